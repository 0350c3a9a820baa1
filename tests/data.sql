-- The tests' shop data, loaded after src/schema.sql. Shop 1 (computer 1) shows layout V,
-- shop 2 (computer 2) layout E; level 0 is the head office that ShopID 0 reads. VAT is 7%.
-- Shop 1's coupon change document type (35) has no header.
-- Receipts (all DocType 8):
--   T1 C1  2026-12-01 12:15 Hall     RC2612/000001  member 20 and voucher 5 discounts, a voided
--                                                   line (quantity 0, no discount row), a free
--                                                   line (ProductSetType -2); cash 225.00
--   T2 C1  2026-12-01 19:40 Terrace  RC2612/000002  staff 12 and price promotion 20 discounts,
--                                                   service charge 24.80 + VAT 1.74, full tax
--                                                   invoice TX2612/000005, a voided last line;
--                                                   card 200.00 and voucher 74.54
--   T3 C1  2026-12-01 20:05 Hall     RC2612/000003  voided receipt (status 4); cash 100.00
--   T4 C1  2026-12-02 09:30 Hall     RC2612/000004  coupon 30 and bill discount 37, a package
--                                                   (not in revenue 1) used; prepaid card 333.00
--   T5 C1  2026-12-02 10:00 Hall     open bill, no receipt number yet
--   T1 C2  2026-12-01 13:00 Terrace  receipt 7      shop 2, VAT added on top, other percent 10
--                                                   and each product 5 discounts; cash 251.45

INSERT INTO PropertyInfo VALUES (1, 0, 0, 0, 1);
INSERT INTO CompanyProfile VALUES (1, 7), (2, 7);
INSERT INTO ProductLevel (ProductLevelID, IsShop, Deleted, ShopType, DisplayReceiptVATableType) VALUES
  (0, 0, 0, 0, 1), (1, 1, 0, 0, 1), (2, 1, 0, 1, 2), (3, 1, 1, 0, 1);
INSERT INTO DocumentType VALUES
  (8, 1, 1, 1, 'RC'), (11, 1, 1, 1, 'TX'), (35, 1, 1, 1, NULL),
  (8, 2, 2, 1, 'RE'), (11, 2, 2, 1, 'TE'), (35, 2, 2, 1, 'CE');
INSERT INTO Staffs VALUES (1, 'Bob', 'Smith'), (2, 'Carl', 'Diaz');
INSERT INTO Members VALUES (1, 'Ann', 'Lee');
INSERT INTO PromotionPriceGroup VALUES (1, 'Member 10%'), (2, 'Staff 10%'), (3, 'Gift Voucher');
INSERT INTO TableZone VALUES (1, 'Hall'), (2, 'Terrace');
INSERT INTO TableNo VALUES (1, 1, '1', 'H1'), (2, 1, '2', 'H2'), (3, 2, '3', 'P1');
INSERT INTO Session VALUES
  (1, 1, '2026-12-01', '2026-12-01 10:00:00', '2026-12-01 23:00:00'),
  (1, 2, '2026-12-01', '2026-12-01 11:00:00', '2026-12-01 23:30:00'),
  (2, 1, '2026-12-02', '2026-12-02 09:00:00', '2026-12-02 22:00:00');
INSERT INTO ProductGroup VALUES (1, 'Food'), (2, 'Drinks'), (3, 'Services');
INSERT INTO ProductDept VALUES (1, 1, 'Main'), (2, 1, 'Dessert'), (3, 2, 'Soft Drinks'), (4, 3, 'Packages');
INSERT INTO Products VALUES
  (1, 'F001', 'Fried Rice', 1), (2, 'F002', 'Noodles', 1), (3, 'F003', 'Cake', 2),
  (4, 'B001', 'Cola', 3), (5, 'P001', 'Spa Package', 4), (6, 'F004', 'Steak', 1);
INSERT INTO ProductNotInRevenueType VALUES (1), (2), (3);
INSERT INTO ProductType VALUES (0, 0), (5, 1), (6, 2);

INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, CloseComputerID, SessionID, TableID, ReceiptID, ReceiptYear, ReceiptMonth,
  SaleDate, OpenTime, PaidTime, TransactionStatusID, TransactionName, TransactionVATable, TransactionVAT, TransactionExcludeVAT,
  ServiceCharge, ServiceChargeVAT, OtherAmountDiscount, PaidStaffID, VoidStaffID, StaffDiscountID, MemberDiscountID,
  StaffPriceGroupID, MemberPriceGroupID, CouponDiscountID, CouponDiscountTypeID) VALUES
  (1, 1, 1, 1, 1, 1, 1, 2026, 12, '2026-12-01', '2026-12-01 12:15:00', '2026-12-01 12:50:00', 2, NULL, 225, 14.72, 0, 0, 0, 0, 1, NULL, NULL, 1, NULL, 1, NULL, NULL),
  (2, 1, 1, 1, 1, 3, 2, 2026, 12, '2026-12-01', '2026-12-01 19:40:00', '2026-12-01 20:30:00', 2, 'Tom', 274.54, 17.96, 0, 24.80, 1.74, 0, 1, NULL, 2, NULL, 2, NULL, NULL, NULL),
  (3, 1, 1, 1, 1, 2, 3, 2026, 12, '2026-12-01', '2026-12-01 20:05:00', '2026-12-01 20:20:00', 4, NULL, 100, 6.54, 0, 0, 0, 0, 1, 1, NULL, NULL, NULL, NULL, NULL, NULL),
  (4, 1, 1, 1, 2, 1, 4, 2026, 12, '2026-12-02', '2026-12-02 09:30:00', '2026-12-02 10:10:00', 2, NULL, 333, 21.79, 0, 0, 0, 37, 2, NULL, NULL, NULL, NULL, NULL, 1, 1),
  (5, 1, 1, 1, 2, 2, 0, NULL, NULL, '2026-12-02', '2026-12-02 10:00:00', NULL, 1, NULL, 0, 0, 0, 0, 0, 0, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
  (1, 2, 2, 2, 1, 3, 7, 2026, 12, '2026-12-01', '2026-12-01 13:00:00', '2026-12-01 13:45:00', 2, NULL, 251.45, 16.45, 16.45, 0, 0, 0, 2, NULL, NULL, NULL, NULL, NULL, NULL, NULL);

INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, OrderStatusID, ProductSetType, VATType, Amount, Price, RetailPrice) VALUES
  (1, 1, 1, 1, 1, 0, 1, 2, 100, 100),
  (1, 1, 2, 4, 1, 0, 1, 1, 50, 50),
  (1, 1, 3, 3, 3, 0, 1, 0, 80, 80),
  (1, 1, 4, 4, 1, -2, 1, 1, 50, 50),
  (2, 1, 1, 2, 1, 0, 1, 1, 120, 120),
  (2, 1, 2, 3, 1, 0, 1, 2, 80, 80),
  (2, 1, 3, 4, 3, 0, 1, 0, 50, 50),
  (3, 1, 1, 1, 1, 0, 1, 1, 100, 100),
  (4, 1, 1, 5, 1, 5, 1, 1, 300, 300),
  (4, 1, 2, 4, 1, 0, 1, 2, 50, 50),
  (5, 1, 1, 1, 1, 0, 1, 1, 100, 100),
  (1, 2, 1, 6, 1, 0, 2, 1, 200, 200),
  (1, 2, 2, 4, 1, 0, 2, 1, 50, 50);

INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, TotalRetailPrice, TotalPrice, SalePrice, MemberDiscount,
  StaffDiscount, CouponDiscount, VoucherDiscount, OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount) VALUES
  (1, 1, 1, 200, 200, 180, 20, 0, 0, 0, 0, 0, 0),
  (1, 1, 2, 50, 50, 45, 0, 0, 0, 5, 0, 0, 0),
  (1, 1, 4, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0),
  (2, 1, 1, 120, 120, 108, 0, 12, 0, 0, 0, 0, 0),
  (2, 1, 2, 160, 160, 140, 0, 0, 0, 0, 0, 0, 20),
  (3, 1, 1, 100, 100, 100, 0, 0, 0, 0, 0, 0, 0),
  (4, 1, 1, 300, 300, 270, 0, 0, 30, 0, 0, 0, 0),
  (4, 1, 2, 100, 100, 100, 0, 0, 0, 0, 0, 0, 0),
  (5, 1, 1, 100, 100, 100, 0, 0, 0, 0, 0, 0, 0),
  (1, 2, 1, 200, 200, 190, 0, 0, 0, 0, 10, 0, 0),
  (1, 2, 2, 50, 50, 45, 0, 0, 0, 0, 0, 5, 0);

INSERT INTO OrderTransactionFullTaxInvoice VALUES (2, 1, 11, 5, 2026, 12);
INSERT INTO PackageHistory VALUES (4, 1, 1, 1, 40, 2.80);

INSERT INTO PayType VALUES
  (1, 'Cash', 'CA', 1, 0, 0, 0), (2, 'Credit Card', 'CC', 1, 0, 0, 0),
  (3, 'Voucher', 'VO', 1, 0, 0, 0), (8, 'Prepaid Card', 'PP', 0, 1, 0, 5);
INSERT INTO BankName VALUES (1, 'City Bank');
INSERT INTO CreditCardType VALUES (1, 'Visa');
INSERT INTO PayDetail (TransactionID, ComputerID, PayDetailID, PayTypeID, Amount, PaymentVAT, PrepaidDiscountPercent,
  CreditCardNo, ExpireMonth, ExpireYear, BankName, CreditCardType, PaidByName) VALUES
  (1, 1, 1, 1, 225, 14.72, 0, NULL, 0, 0, NULL, NULL, NULL),
  (2, 1, 1, 2, 200, 13.08, 0, '4111-XXXX-1111', 5, 2028, 1, 1, NULL),
  (2, 1, 2, 3, 74.54, 4.88, 0, NULL, 0, 0, NULL, NULL, 'GV/000007'),
  (3, 1, 1, 1, 100, 6.54, 0, NULL, 0, 0, NULL, NULL, NULL),
  (4, 1, 1, 8, 333, 21.79, 5, NULL, 0, 0, NULL, NULL, 'Card 0042'),
  (1, 2, 1, 1, 251.45, 16.45, 0, NULL, 0, 0, NULL, NULL, NULL);
INSERT INTO VoucherDetail VALUES (1, 'GV', 1);
INSERT INTO PayByVoucher VALUES (2, 1, 7, 1, 3);
INSERT INTO PayByCreditMoney VALUES
  (1, '2026-12-02', 1, 500, 32.71, 2),
  (1, '2026-12-02', 2, 300, 19.63, 9);

-- Shop 1's copy tables, read when ImportDataToCopyTable is 1, hold one receipt as the shop
-- numbered it: receipt 4, under the TransactionID 1 that receipt 1 has here.
CREATE TABLE OrderTransaction0001 AS SELECT * FROM OrderTransaction WHERE TransactionID=4 AND ComputerID=1;
CREATE TABLE OrderDetail0001 AS SELECT * FROM OrderDetail WHERE TransactionID=4 AND ComputerID=1;
CREATE TABLE OrderDiscountDetail0001 AS SELECT * FROM OrderDiscountDetail WHERE TransactionID=4 AND ComputerID=1;
CREATE TABLE PayDetail0001 AS SELECT * FROM PayDetail WHERE TransactionID=4 AND ComputerID=1;
UPDATE OrderTransaction0001 SET TransactionID=1;
UPDATE OrderDetail0001 SET TransactionID=1;
UPDATE OrderDiscountDetail0001 SET TransactionID=1;
UPDATE PayDetail0001 SET TransactionID=1;
CREATE TABLE OrderTransactionFullTaxInvoice0001 LIKE OrderTransactionFullTaxInvoice;
CREATE TABLE PayByCreditMoney0001 LIKE PayByCreditMoney;
