-- Head office: promotions of the promotion component (part 002): promotion methods (PromotionUnit),
-- promotion bundles (Promotion) with their time windows, and the form templates that the template
-- component (U8DRP_Template.SaveC) saves forms by: for a template (fchrMainID) the table and key
-- field of its Head and of each detail section.
CREATE TABLE PromotionUnit (
    fchrPromotionUnitID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrPromotionUnitCode nvarchar(50) NULL,
    fchrPromotionUnitName nvarchar(100) NULL,
    ftinPromotionUnitMode tinyint NULL,
    fchrMemo nvarchar(200) NULL,
    fbitNoUsed bit NOT NULL DEFAULT 0,
    fdtmLastModifyTime datetime NULL,
    fchrTimeStamp varchar(50) NULL
);

CREATE TABLE PromotionPloyDetail (
    fchrPromotionPloyDetailID varchar(50) NOT NULL PRIMARY KEY,
    fchrPromotionPloyID varchar(50) NULL,
    fchrAccountID varchar(50) NULL,
    fchrPromotionUnitID varchar(50) NULL
);

CREATE TABLE Promotion (
    fchrPromotionID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fnarPromotionCode nvarchar(50) NULL,
    fnarPromotionName nvarchar(100) NULL,
    ftinType tinyint NOT NULL DEFAULT 0,
    fdtmStartDate datetime NULL,
    fdtmEndDate datetime NULL,
    flotPrice decimal(18, 2) NULL,
    fchrMemo nvarchar(200) NULL,
    fbitNoUsed bit NOT NULL DEFAULT 0
);

CREATE TABLE PromotionPloyPeriod (
    fchrPPPeriodID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrPromotionPloyID varchar(50) NULL,
    fintStartTime int NULL,
    fintEndTime int NULL,
    fbitExport bit NULL,
    fdtmLastModifyTime datetime NULL
);

CREATE TABLE TemplateTable (
    fchrMainID varchar(50) NOT NULL,
    fchrSection varchar(50) NOT NULL,
    fchrTableName varchar(100) NOT NULL,
    fchrKeyField varchar(100) NOT NULL
);

-- The promotion bundle form.
INSERT INTO TemplateTable (fchrMainID, fchrSection, fchrTableName, fchrKeyField)
VALUES ('8b3e5a1c-2f47-4d6e-9c1a-5e7d3b2a9f10', 'Head', 'Promotion', 'fchrPromotionID');
