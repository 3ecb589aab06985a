-- Rows every test starts from: shop 1 and computer 1, two pay types, four receipts over two days.
-- 1 Dec: receipt 1 (2 Rice at 50, 1 Tea at 20, cash 120) and receipt 2 (1 Noodle at 80 less a member
-- discount of 10, card 70). 2 Dec: receipt 3, voided (1 Rice, cash 50), and receipt 4 (3 Tea at 20,
-- cash 40 and card 20). Prices include 7% VAT.
INSERT INTO Property (PropertyID) VALUES (1);
INSERT INTO ProductLevel (ProductLevelID, ShopType) VALUES (0, 0), (1, 0);
INSERT INTO ComputerName VALUES (1, 'REG-0001');
INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) VALUES (8, 1, 1, 1, 'RC');
INSERT INTO PayType (TypeID, PayType) VALUES (1, 'Cash'), (2, 'Credit Card');
INSERT INTO Staffs VALUES (1, 'Ann', 'Lee'), (2, 'Bob', 'Kim');
INSERT INTO Members VALUES (1, 'May', 'Tan');
INSERT INTO ProductGroup VALUES (1, 'Food'), (2, 'Drink');
INSERT INTO ProductDept VALUES (1, 1, 'Main'), (2, 2, 'Cold');
INSERT INTO Products VALUES (1, 1, 'F01', 'Rice'), (2, 1, 'F02', 'Noodle'), (3, 2, 'D01', 'Tea');
INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, CloseComputerID, SaleDate, OpenTime, PaidTime, ReceiptID, ReceiptMonth, ReceiptYear, TransactionStatusID, PaidStaffID, VoidStaffID, MemberDiscountID, TransactionVATable, TransactionVAT) VALUES
 (1, 1, 1, 1, '2026-12-01', '2026-12-01 10:15', '2026-12-01 10:40', 1, 12, 2026, 2, 1, 0, 0, 120, 7.85),
 (2, 1, 1, 1, '2026-12-01', '2026-12-01 12:30', '2026-12-01 12:55', 2, 12, 2026, 2, 1, 0, 1, 70, 4.58),
 (3, 1, 1, 1, '2026-12-02', '2026-12-02 09:40', '2026-12-02 09:50', 3, 12, 2026, 99, 1, 2, 0, 50, 3.27),
 (4, 1, 1, 1, '2026-12-02', '2026-12-02 18:05', '2026-12-02 18:20', 4, 12, 2026, 2, 2, 0, 0, 60, 3.93);
INSERT INTO PickTransactionDetail (TransactionID, ComputerID, CloseComputerID, SaleDate, ReceiptID, ReceiptMonth, ReceiptYear)
 SELECT TransactionID, ComputerID, CloseComputerID, SaleDate, ReceiptID, ReceiptMonth, ReceiptYear FROM OrderTransaction;
INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, Amount, Price, RetailPrice) VALUES
 (1, 1, 1, 1, 2, 50, 50), (1, 1, 2, 3, 1, 20, 20), (2, 1, 1, 2, 1, 80, 80), (3, 1, 1, 1, 1, 50, 50), (4, 1, 1, 3, 3, 20, 20);
INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, TotalPrice, TotalRetailPrice, SalePrice, MemberDiscount) VALUES
 (1, 1, 1, 100, 100, 100, 0), (1, 1, 2, 20, 20, 20, 0), (2, 1, 1, 80, 80, 70, 10), (3, 1, 1, 50, 50, 50, 0), (4, 1, 1, 60, 60, 60, 0);
INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount, PaymentVAT) VALUES
 (1, 1, 1, 1, 120, 7.85), (1, 2, 1, 2, 70, 4.58), (1, 3, 1, 1, 50, 3.27), (1, 4, 1, 1, 40, 2.62), (2, 4, 1, 2, 20, 1.31);
