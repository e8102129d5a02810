-- The tables and columns that AWSysEDI and its business objects read, for SQLite.
Create Table SvcAccount (AccountID Integer Primary Key, AccountCode Text, OrderBillID Integer, TitleObjectNo Text, CurrencyType Integer, TotalFeeAmount Real, AccExchRate Real);
Create Table SvcOrderBill (OrderBillID Integer Primary Key, OrderBillCode Text, ShippingDate Text, AirCarrierCode Text, DRCode Text, VessleName Text, Voyage Text, OrderProfitID Integer);
Create Table SvcOrderProfit (OrderProfitID Integer Primary Key, USDExchangeRate Real, HKDExchangeRate Real, EURExchangeRate Real, JPYExchangeRate Real);
Create Table SvcOrderFee (AccountID Integer, FeeTypeNo Text, FeeAmount Real);
Create Table SvcInvoice (InvoiceID Integer Primary Key, AccountCode Text, AccountObjectNo Text, ShippingDate Text, CurrencyType Integer, TotalFeeAmount Real, DRCode Text, BLCode Text, VessleName Text, Voyage Text);
Create Table SvcInvoiceFee (InvoiceID Integer, FeeTypeNo Text, FeeAmount Real);
Create Table MTObject (ObjectNo Text Primary Key, ObjectNameC Text, TaxCode Text, EMail3 Text, RMBBankName Text, RMBBankCode Text, USDBankName Text, USDBankCode Text, StandarCode Text);
Create Table MTFeeType (FeeTypeNo Text Primary Key, FeeTypeNameC Text);
-- Named codes; ConstType 41 is the currency type.
Create Table SysConst (ConstType Integer, ConstValue Integer, ConstName Text);
Insert Into SysConst Values (41, 0, 'RMB'), (41, 1, 'USD'), (41, 2, 'HKD'), (41, 3, 'EUR'), (41, 4, 'JPY');
