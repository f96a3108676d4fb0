-- Countries and telephone areas read as Areas.lib (built with: sqlite3 Areas.lib < Areas.sql).
-- Country.Code is the calling code; Area.Code is the calling code followed by the area code.
-- StdAccess is the national prefix ('1' for NANP countries); InternationalAccess the prefix
-- dialled before a calling code.

CREATE TABLE Country (
    Id INTEGER PRIMARY KEY,
    Name TEXT NOT NULL,
    Code TEXT NOT NULL,
    StdAccess TEXT NOT NULL DEFAULT '',
    InternationalAccess TEXT NOT NULL DEFAULT '',
    CountryCode TEXT NOT NULL DEFAULT '',
    LanguageCode TEXT NOT NULL DEFAULT ''
);

CREATE TABLE Area (
    Id INTEGER PRIMARY KEY,
    CountryId INTEGER NOT NULL REFERENCES Country(Id),
    Code TEXT NOT NULL,
    Name TEXT NOT NULL,
    NonGeographic INTEGER NOT NULL DEFAULT 0,
    DialingRule TEXT NOT NULL DEFAULT '',
    OverlayCode TEXT NOT NULL DEFAULT ''
);

CREATE INDEX AreaCountry ON Area (CountryId);
CREATE INDEX AreaCode ON Area (Code);

INSERT INTO Country (Id, Name, Code, StdAccess, InternationalAccess, CountryCode, LanguageCode) VALUES
    (1, 'United Kingdom', '44', '0', '00', 'GB', 'en'),
    (2, 'United States', '1', '1', '011', 'US', 'en'),
    (3, 'France', '33', '0', '00', 'FR', 'fr'),
    (4, 'Germany', '49', '0', '00', 'DE', 'de'),
    (5, 'Ireland', '353', '0', '00', 'IE', 'en'),
    (6, 'Netherlands', '31', '0', '00', 'NL', 'nl'),
    (7, 'Spain', '34', '', '00', 'ES', 'es');

INSERT INTO Area (Id, CountryId, Code, Name, NonGeographic, DialingRule, OverlayCode) VALUES
    -- United Kingdom
    (1, 1, '4420', 'London', 0, '', ''),
    (2, 1, '44161', 'Manchester', 0, '', ''),
    (3, 1, '44121', 'Birmingham', 0, '', ''),
    (4, 1, '44131', 'Edinburgh', 0, '', ''),
    (5, 1, '44141', 'Glasgow', 0, '', ''),
    (6, 1, '44113', 'Leeds', 0, '', ''),
    (7, 1, '44151', 'Liverpool', 0, '', ''),
    (8, 1, '44117', 'Bristol', 0, '', ''),
    (9, 1, '441223', 'Cambridge', 0, '', ''),
    (10, 1, '441865', 'Oxford', 0, '', ''),
    (11, 1, '447', 'Mobile', 1, '', ''),
    (12, 1, '44800', 'Freephone', 1, '', ''),
    (13, 1, '44808', 'Freephone', 1, '', ''),
    (14, 1, '443', 'Non-geographic', 1, '', ''),
    (15, 1, '4484', 'Special rate', 1, '', ''),
    (16, 1, '4487', 'Special rate', 1, '', ''),
    (17, 1, '449', 'Premium rate', 1, '', ''),
    -- United States
    (18, 2, '1212', 'New York', 0, '10-digit', '646,332,917'),
    (19, 2, '1312', 'Chicago', 0, '10-digit', '872'),
    (20, 2, '1213', 'Los Angeles', 0, '10-digit', '323'),
    (21, 2, '1415', 'San Francisco', 0, '10-digit', '628'),
    (22, 2, '1202', 'Washington', 0, '10-digit', '771'),
    (23, 2, '1617', 'Boston', 0, '10-digit', '857'),
    (24, 2, '1305', 'Miami', 0, '10-digit', '786'),
    (25, 2, '1206', 'Seattle', 0, '', ''),
    (26, 2, '1800', 'Toll free', 1, '', ''),
    (27, 2, '1888', 'Toll free', 1, '', ''),
    (28, 2, '1877', 'Toll free', 1, '', ''),
    (29, 2, '1900', 'Premium rate', 1, '', ''),
    -- France
    (30, 3, '331', 'Paris', 0, '', ''),
    (31, 3, '332', 'North-West France', 0, '', ''),
    (32, 3, '333', 'North-East France', 0, '', ''),
    (33, 3, '334', 'South-East France', 0, '', ''),
    (34, 3, '335', 'South-West France', 0, '', ''),
    (35, 3, '336', 'Mobile', 1, '', ''),
    (36, 3, '337', 'Mobile', 1, '', ''),
    (37, 3, '33800', 'Freephone', 1, '', ''),
    -- Germany
    (38, 4, '4930', 'Berlin', 0, '', ''),
    (39, 4, '4940', 'Hamburg', 0, '', ''),
    (40, 4, '4989', 'Munich', 0, '', ''),
    (41, 4, '49221', 'Cologne', 0, '', ''),
    (42, 4, '4969', 'Frankfurt', 0, '', ''),
    (43, 4, '4915', 'Mobile', 1, '', ''),
    (44, 4, '4916', 'Mobile', 1, '', ''),
    (45, 4, '4917', 'Mobile', 1, '', ''),
    (46, 4, '49800', 'Freephone', 1, '', ''),
    -- Ireland
    (47, 5, '3531', 'Dublin', 0, '', ''),
    (48, 5, '35321', 'Cork', 0, '', ''),
    (49, 5, '35361', 'Limerick', 0, '', ''),
    (50, 5, '35391', 'Galway', 0, '', ''),
    (51, 5, '3538', 'Mobile', 1, '', ''),
    (52, 5, '3531800', 'Freephone', 1, '', ''),
    -- Netherlands
    (53, 6, '3120', 'Amsterdam', 0, '', ''),
    (54, 6, '3110', 'Rotterdam', 0, '', ''),
    (55, 6, '3170', 'The Hague', 0, '', ''),
    (56, 6, '3130', 'Utrecht', 0, '', ''),
    (57, 6, '316', 'Mobile', 1, '', ''),
    (58, 6, '31800', 'Freephone', 1, '', ''),
    -- Spain (no national prefix)
    (59, 7, '3491', 'Madrid', 0, '', ''),
    (60, 7, '3493', 'Barcelona', 0, '', ''),
    (61, 7, '34954', 'Seville', 0, '', ''),
    (62, 7, '3496', 'Valencia', 0, '', ''),
    (63, 7, '346', 'Mobile', 1, '', ''),
    (64, 7, '347', 'Mobile', 1, '', ''),
    (65, 7, '34900', 'Freephone', 1, '', '');
