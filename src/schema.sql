-- The tables of POSCalculateTransactionTime, for MariaDB or MySQL.
CREATE TABLE IF NOT EXISTS OrderTransaction (
  TransactionID int NOT NULL, ComputerID int NOT NULL, SaleMode int NOT NULL, SaleDate date NOT NULL, ShopID int NOT NULL,
  OpenTime datetime NULL, PaidTime datetime NULL,
  PRIMARY KEY (TransactionID, ComputerID), INDEX ShopSaleDate (ShopID, SaleDate));

-- The items of an order transaction: when each was ordered, sent to the KDS and finished there.
CREATE TABLE IF NOT EXISTS OrderDetail (
  OrderDetailID int NOT NULL, TransactionID int NOT NULL, ComputerID int NOT NULL,
  OrderTime datetime NULL, SendToKDSTime datetime NULL, KDSFinishTime datetime NULL,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID), INDEX OrderTransaction (TransactionID, ComputerID));

CREATE TABLE IF NOT EXISTS OrderTransactionTimeDetail (
  TransactionID int NOT NULL, ComputerID int NOT NULL, SaleMode int NOT NULL, SaleDate date NOT NULL, ShopID int NOT NULL,
  OpenTime datetime NULL, PaidTime datetime NULL, FirstOrderTime datetime NULL, FirstSendToKDSTime datetime NULL,
  FirstFinishTime datetime NULL, LastFinishTime datetime NULL, UpdateDate datetime NOT NULL,
  PRIMARY KEY (TransactionID, ComputerID), INDEX ShopSaleDate (ShopID, SaleDate));

CREATE TABLE IF NOT EXISTS ErrorDetail (
  ErrorID int NOT NULL AUTO_INCREMENT PRIMARY KEY, ErrorTime datetime NOT NULL, ErrorDetail text NOT NULL);
