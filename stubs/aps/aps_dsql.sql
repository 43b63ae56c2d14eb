-- Stand-in for the APS practice database (SQL Server, not to be had here): schema dbo of database
-- aps_dsql on PostgreSQL, with the two tables ApsConfig's queries read and two groups of clients.
SET client_min_messages = warning;
DROP SCHEMA IF EXISTS dbo CASCADE;
CREATE SCHEMA dbo;
SET search_path = dbo;

CREATE TABLE cdbClientType (
    ctpID integer PRIMARY KEY,
    ctpDesc varchar(60) NOT NULL
);

CREATE TABLE cdbClient (
    objInstId integer PRIMARY KEY,
    cltSortName varchar(100) NOT NULL,
    cltType integer NOT NULL REFERENCES cdbClientType (ctpID),
    cltFirstName varchar(60),
    cltLastName varchar(60),
    cltDebtorID integer NOT NULL,
    cltFamilyGroup integer NOT NULL,
    cltTerminationDate date
);

INSERT INTO cdbClientType VALUES
    (1, 'Individual'), (2, 'Company'), (3, 'Discretionary Trust'), (4, 'Trustee Company'),
    (5, 'Unit Trust'), (6, 'Spouse'), (7, 'Superannuation Fund');

-- Debtor groups: 100 (Brown) and 200 (Green); 300 has left. Family groups: 101 and 200.
INSERT INTO cdbClient VALUES
    (100, 'Brown, Peter', 1, 'Peter', 'Brown', 100, 101, NULL),
    (101, 'Brown, Mary', 6, 'Mary', 'Brown', 100, 101, NULL),
    (102, 'Brown Family Trust', 3, NULL, NULL, 100, 101, NULL),
    (103, 'Brown Nominees Pty Ltd', 4, NULL, NULL, 100, 200, NULL),
    (104, 'Brown Super Fund', 7, NULL, NULL, 100, 200, NULL),
    (200, 'Green Holdings Pty Ltd', 2, NULL, NULL, 200, 200, NULL),
    (201, 'Green Unit Trust', 5, NULL, NULL, 200, 101, NULL),
    (300, 'Grey, Old', 1, 'Old', 'Grey', 300, 300, '2020-06-30');
