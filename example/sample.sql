-- Sample data for the example: the own company (option Owner/GRCompany), partners, banks and
-- payment documents.
INSERT INTO SAFOPTIONS VALUES (1, 'Owner', 'GRCompany', 1);
INSERT INTO GRCURRENCY VALUES (1, 'EUR');
INSERT INTO GRCOMPANY VALUES (1, '70000001', 'Näidisasutus'), (2, '10000002', 'Paber & Pliiats OÜ'), (3, '10000003', 'Kontor AS'),
    (4, 'HRB 1234', 'Müller GmbH');
INSERT INTO GRBANK VALUES (1, 'HABAEE2X', 'Swedbank', 'HABAEE2X'), (2, 'EEUHEE2X', 'SEB', 'EEUHEE2X'),
    (3, 'COBADEFF', 'Commerzbank', 'COBADEFFXXX');
INSERT INTO GRBANKACCOUNT VALUES (1, 1, 1, 'EE382200221020145685', 1, 1), (2, 2, 2, 'EE471000001020145685', 1, 1),
    (3, 3, 1, 'EE932200001234567890', 0, 1), (4, 3, 2, 'EE121010220123456789', 1, 0),
    (5, 4, 3, 'DE89370400440532013000', 1, 1), (6, 4, NULL, 'DE02120300000000202051', 0, 0);
-- Outgoing documents in state H; 3 is incoming, 4 has no document number, 5 is certified and
-- takes the partner's default account, 6 is already sent (state P).
INSERT INTO GDOCUMENT (ID, ISOUTGO, DOCSTATE, ISCERTIFIED, SOURCEDOCNO, DOCDATE, TOTALAMOUNT, IDGRCURRENCY,
    EXPLANATION, REFERENCENO, PARTNERNAME, IDPARTNER, PARTNERADDR, IDPARTNERBACC, IDOWNERBACC,
    PAYMENTTYPE, STATEREFERENCENO) VALUES
    (1, 1, 'H', 0, 'MK-101', '2026-03-05', 1250.5, 1, 'Arve 17', '', 'Paber & Pliiats OÜ', 2, 'Tartu mnt 1', 2, 1, 'U', ''),
    (2, 1, 'H', 0, 'MK-102', '2026-03-06', 99.99, 1, '', '1234561', 'Kontor AS', 3, '', 3, 1, '', '2900082443'),
    (3, 0, 'H', 0, 'SL-7', '2026-03-06', 10, 1, 'Tagastus', '', 'Kontor AS', 3, '', 3, 1, '', ''),
    (4, 1, 'H', 0, '', '2026-03-07', 20, 1, 'Rent', '', 'Kontor AS', 3, '', 3, 1, '', ''),
    (5, 1, 'H', 1, 'MK-105', '2026-03-07', 300, 1, 'Arve 21', '', 'Kontor AS', 3, '', NULL, 1, 'E', ''),
    (6, 1, 'P', 0, 'MK-106', '2026-03-08', 45, 1, 'Arve 22', '', 'Kontor AS', 3, '', 3, 1, '', '');
INSERT INTO BBOOKING VALUES (1, 1, 1250.5), (2, 2, 99.99), (3, 5, 300);
-- Foreign payments for M4Export (IDs 11 to 16): 11 and 12 are valid; 13 has no explanation, 14
-- no partner bank name, 15 the payment balance code "0" and 16 no country.
INSERT INTO GDOCUMENT (ID, ISOUTGO, DOCSTATE, ISCERTIFIED, SOURCEDOCNO, DOCDATE, TOTALAMOUNT, IDGRCURRENCY,
    EXPLANATION, REFERENCENO, PARTNERNAME, IDPARTNER, PARTNERADDR, IDPARTNERBACC, IDOWNERBACC,
    PAYMENTTYPE, PAYMENTCOST, STATEREFERENCENO, PAYMENTBALANCECODE, COUNTRY) VALUES
    (11, 1, 'H', 0, 'VM-201', '2026-03-10', 1500, 1, 'Invoice 5/2026', '', 'Müller GmbH', 4, 'Hauptstr. 1, Berlin', 5, 1, 'E', 'SHR', '', '221', 'DE'),
    (12, 1, 'H', 1, 'VM-202', '2026-03-11', 240.75, 1, 'Invoice 6/2026', 'RF18539007547034', 'Müller GmbH', 4, 'Hauptstr. 1, Berlin', 5, 1, '', 'OUR', '2900082443', '221', 'DE'),
    (13, 1, 'H', 0, 'VM-203', '2026-03-11', 10, 1, '', 'RF18539007547034', 'Müller GmbH', 4, '', 5, 1, '', '', '', '221', 'DE'),
    (14, 1, 'H', 0, 'VM-204', '2026-03-11', 10, 1, 'Invoice 7/2026', '', 'Müller GmbH', 4, '', 6, 1, '', '', '', '221', 'DE'),
    (15, 1, 'H', 0, 'VM-205', '2026-03-11', 10, 1, 'Invoice 8/2026', '', 'Müller GmbH', 4, '', 5, 1, '', '', '', '0', 'DE'),
    (16, 1, 'H', 0, 'VM-206', '2026-03-11', 10, 1, 'Invoice 9/2026', '', 'Müller GmbH', 4, '', 5, 1, '', '', '', '221', NULL);
INSERT INTO BBOOKING VALUES (11, 11, 1500), (12, 12, 240.75);
-- Payroll reports for M5Export: report 1 pays persons at each bank group (Swedbank 22, SEB 10,
-- Luminor 96 and 17, LHV 77, other 42); person 6 has no name, person 7's holdback 5 goes to
-- account 2. Report 2 pays person 9, whose accounts are at other banks.
INSERT INTO WPREPORT VALUES (1, 'Palk 03/2026'), (2, 'Palk 04/2026');
INSERT INTO EREMPLOYEE VALUES (1, 'Mari', 'Tamm'), (2, 'Jaan', 'Kask'), (3, 'Liis', 'Mets'), (4, 'Peeter', 'Saar'),
    (5, 'Anna', 'Lepp'), (6, '', ''), (7, 'Toomas', 'Org'), (8, 'Kati', 'Karu'), (9, 'Ott', 'Tali');
INSERT INTO WRPERSON (ID, CODE, IDEREMPLOYEE, BANKACCNO, BANKACCNO2, IDWRPAYHOLDBACK2, ACCOUNTOWNER2) VALUES
    (1, '48001010001', 1, 'EE382200221020145685', '', 0, ''), (2, '38002020002', 2, 'EE471000001020145685', '', 0, ''),
    (3, '48003030003', 3, 'EE339600001234567890', '', 0, ''), (4, '38004040004', 4, 'EE937700771001234567', '', 0, ''),
    (5, '48005050005', 5, 'EE124200001234567890', '', 0, ''), (6, '38006060006', 6, 'EE382200221020145686', '', 0, ''),
    (7, '38007070007', 7, 'EE382200221020145687', 'EE471000001020145699', 5, 'Ema Org'),
    (8, '48008080008', 8, 'EE381700000001234567', '', 0, ''), (9, '38009090009', 9, 'EE124200009999999999', 'EE124200008888888888', 0, '');
INSERT INTO WPREPORTROW (IDWPREPORT, IDWRPERSON, IDWRPAYHOLDBACK, AMOUNTBASE) VALUES
    (1, 1, 0, 1000), (1, 1, 0, 250.55), (1, 2, 0, 1200), (1, 3, 0, 900.1), (1, 4, 0, 1500), (1, 5, 0, 800),
    (1, 6, 0, 700), (1, 7, 0, 1100), (1, 7, 5, 150), (1, 8, 0, 950), (2, 9, 0, 1300);
