-- Seed data of the SQL Server stand-in (Program.vb): test data, one part per catalog. Each
-- "-- catalog:" line starts the part of that Initial Catalog; only these catalogs exist.
-- The gateway stand-in (stubs/Gateway) listens on 127.0.0.1:5081 with user stub-user,
-- password stub-pass and merchant stub-merchant; owner 2's VeriSignList holds a stale password.
-- catalog: elrolia
INSERT INTO customerGDSInfo VALUES ('DEMO', '127.0.0.1', '14330', 'sa', 'stub', '127.0.0.1', '14330', '127.0.0.1', '14330', 'lcmain');
INSERT INTO customerGDSInfo VALUES ('FAILOVER', '127.0.0.1', '1', 'sa', 'stub', '127.0.0.1', '14330', '', '', NULL);
INSERT INTO customerGDSInfo VALUES ('FAILOVER2', '127.0.0.1', '1', 'sa', 'stub', '127.0.0.1', '1', '127.0.0.1', '14330', NULL);
INSERT INTO customerGDSInfo VALUES ('NODB', '127.0.0.1', '14330', 'sa', 'stub', '127.0.0.1', '14330', '127.0.0.1', '14330', 'missingdb');
INSERT INTO Customer (CustomerID, CustCode, Name, PublicName) VALUES (1, 'DEMO', 'Demo Livery LLC', 'Demo Livery');
INSERT INTO Customer (CustomerID, CustCode, Name, PublicName) VALUES (2, 'FAILOVER', 'Failover Cars', '');
-- catalog: lcmain
INSERT INTO Customer (CustomerID, CustCode, contactName, First_Name, Last_Name, Email, Country, Street, Address2, City, State, Zip, Phone, Company, OwnerID, DefaultWebBookingInfo, iLiveryWebServiceURL) VALUES (120, 'DEMO', 'Jane Doe', 'Jane', 'Doe', 'jane@example.test', 'US', '12 Main St', 'Suite 4', 'Springfield', 'IL', '62701', '5550100', 'Acme Travel', 0, '', 'http://127.0.0.1:8080/ilivery');
INSERT INTO Customer (CustomerID, CustCode, contactName, First_Name, Last_Name, Email, Country, Street, City, State, Zip, Phone, Company, OwnerID) VALUES (121, 'DEMO', NULL, 'Marc', 'Roy', 'marc@example.test', 'Canada', '', 'Montreal', 'QC', '0', '5550101', NULL, 2);
INSERT INTO resdetailline (TripID, CustomerID, CustomerAcct, Account_Group, PickUpDate, StatusKey, PayMethod, TotalDue, AcctName, Card_ExpDt, Card_Street, Card_Zip, Card_Type, Passenger_Name, NumOfPassengers, Rate, Farm_Status, OwnerID, TripStage) VALUES (5001, 120, 'ACME', 'EAST', '2026-12-30 09:30:00', 1, 3, 150.00, 'Jane Doe', '2028-05-01 00:00:00', '12 Main St', '62701', 'Visa', 'Jane Doe', 2, 150.00, 0, 0, 0);
INSERT INTO resdetailline (TripID, CustomerID, CustomerAcct, PickUpDate, StatusKey, PayMethod, TotalDue, Passenger_Name, OwnerID, TripStage) VALUES (5002, 121, 'ROY', '2027-01-05 14:00:00', 1, 2, 80.00, 'Marc Roy', 2, 0);
INSERT INTO resdetailline (TripID, CustomerID, CustomerAcct, PickUpDate, StatusKey, PayMethod, TotalDue, Passenger_Name, OwnerID, TripStage) VALUES (5003, 120, 'ACME', '2027-02-01 08:00:00', 1, 3, 60.00, 'Jane Doe', NULL, 2);
INSERT INTO ResdetailExtension (TripID, GroundPay_Email, GroundPay_CountryCode, addcardfrommail) VALUES (5001, 'jane@example.test', 'US', '1');
INSERT INTO ResdetailExtension (TripID) VALUES (5002);
INSERT INTO CustAcctHist (CustomerID, CustomerAcct, PayMethod, UsageCount, AcctName, Card_ExpDt, Card_Street, Card_zip, Card_type, setdefault, companyName, GroundPay_CountryCode) VALUES (120, 'TKSEED0001', 3, 1, 'Jane Doe', '2028-05-01 00:00:00', '12 Main St', '62701', 'Personal', 1, 'Acme Travel', 'US');
INSERT INTO AccountGroup VALUES ('ACME', 'EAST', '', '');
INSERT INTO GroundPayRequest VALUES ('INV-1', 5001, 0, 1, 'EAST', 'billing@acme.test', '2026-12-01 10:00:00', NULL);
INSERT INTO GroundPayRequestArchived VALUES ('INV-0', -4999, 1, '2026-10-01 10:00:00');
INSERT INTO InvoiceRequest VALUES (5001, 'Acme Travel', 'Jane', 'Doe', '12 Main St', 'Springfield', 'IL', '62701', 'US', 'billing@acme.test', '2027-01-15 00:00:00');
INSERT INTO InvoiceRequest VALUES (5003, 'Acme Travel', 'Jane', 'Doe', '12 Main St', 'Springfield', 'IL', '62701', 'US', 'billing@acme.test', NULL);
INSERT INTO GroundPayAccountsReceivable VALUES (5001, 'ACME', 'INV-1', 'uuid-5001', 150.00, '2026-12-01 10:00:00', 'I-77', NULL, NULL);
INSERT INTO Grouped_InvoicesArchive VALUES (5001, 'ACME', 'EAST', '2026-11-30 00:00:00');
INSERT INTO LcOption VALUES ('defaultconfigs', 'VeriSignList', '[!][!][!][!][!][!][!][!][!][!][!][!][!][!][!][!][!][!][!]http://127.0.0.1:5081[!]stub-user[!]stub-pass[!]stub-merchant[!]partner[!]partnerpass', 0, 'gateway of owner 0');
INSERT INTO LcOption VALUES ('defaultconfigs', 'VeriSignList2', '[!][!][!][!][!][!][!][!][!][!][!][!][!][!][!][!][!][!][!]http://127.0.0.1:5081[!]stub-user[!]old-pass[!]stub-merchant[!]partner[!]partnerpass', 2, 'gateway of owner 2');
INSERT INTO LcOption VALUES ('defaultconfigs', 'DefaultValue', '000000000000000000100000', 0, '');
INSERT INTO LcOption VALUES ('defaultconfigs', 'DefaultValue_CreditCardSaveAsOwner', 'Personal|Business', 0, '');
INSERT INTO LcOption VALUES ('DefaultSystem!!!GroundPayInfo', 'URLToken', '/api/token/card/clearText/create', 0, '');
INSERT INTO LcOption VALUES ('DefaultSystem!!!GroundPayInfo', 'URLTransactioncharge', '/api/transaction/card/token/charge', 0, '');
INSERT INTO LcOption VALUES ('DefaultSystem!!!GroundPayInfo', 'ThelinkwillexpireinXhours', '48', 0, '');
INSERT INTO LcOption VALUES ('DefaultSystem!!!GroundPayInfo', 'HideGroundPayCaptCha', '0', 0, '');
INSERT INTO LcOption VALUES ('DefaultSystem', 'sDefaultcountry', 'USA', 0, '');
INSERT INTO LcOption VALUES ('MyCompany0Address', '12 Depot Rd', '', 0, '');
INSERT INTO LcOption VALUES ('MyCompany0Phone', '555-0199', '', 0, '');
INSERT INTO LcOption VALUES ('MyCompany0Policy1', 'Cancel 24 hours ahead. ', '', 0, '');
INSERT INTO LcOption VALUES ('MyCompany0Policy10', 'Thank you.', '', 0, '');
INSERT INTO LcOption VALUES ('MyCompany0Policy2', 'No smoking.', '', 0, '');
INSERT INTO Country VALUES ('Canada', 'CA');
INSERT INTO Country VALUES ('United States', 'US');
INSERT INTO Country VALUES ('Atlantis', '');
INSERT INTO CountryCallingCodes VALUES ('United States', '+1');
INSERT INTO CountryCallingCodes VALUES ('Canada', '+1');
INSERT INTO PaymentMethodELROLIA VALUES (1, 'American Express');
INSERT INTO PaymentMethodELROLIA VALUES (2, 'MasterCard');
INSERT INTO PaymentMethodELROLIA VALUES (3, 'Visa');
INSERT INTO PaymentMethodELROLIA VALUES (4, 'Cash');
INSERT INTO PaymentMethodELROLIA VALUES (6, 'Discover');
INSERT INTO DefaultConfigs VALUES (1)
