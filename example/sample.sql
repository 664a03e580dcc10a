-- Sample data for the example: the own company (option Owner/GRCompany), partners, banks and
-- payment documents.
INSERT INTO SAFOPTIONS VALUES (1, 'Owner', 'GRCompany', 1);
INSERT INTO GRCURRENCY VALUES (1, 'EUR');
INSERT INTO GRCOMPANY VALUES (1, '70000001', 'Näidisasutus'), (2, '10000002', 'Paber & Pliiats OÜ'), (3, '10000003', 'Kontor AS');
INSERT INTO GRBANK VALUES (1, 'HABAEE2X', 'Swedbank', 'HABAEE2X'), (2, 'EEUHEE2X', 'SEB', 'EEUHEE2X');
INSERT INTO GRBANKACCOUNT VALUES (1, 1, 1, 'EE382200221020145685', 1, 1), (2, 2, 2, 'EE471000001020145685', 1, 1),
    (3, 3, 1, 'EE932200001234567890', 0, 1), (4, 3, 2, 'EE121010220123456789', 1, 0);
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
