-- Head office: what the stored-value card component (part 008, ClsStoredCard and ClsChangeNo) adds
-- to the card tables of 14_StoredCard.sql: the balance's check strings, the columns of a card's
-- movement records, and the log of card changes (password, customer, stop/start).
ALTER TABLE StoredCard ADD fchrDESString varchar(200) NULL;
ALTER TABLE StoredCard ADD fchrCryString varchar(200) NULL;

ALTER TABLE StoredCardRecord ADD fdtmOperatingDate datetime NULL;
ALTER TABLE StoredCardRecord ADD flotCurrentAmount decimal(18, 2) NULL;
ALTER TABLE StoredCardRecord ADD flotUseDiscount decimal(18, 4) NULL;
ALTER TABLE StoredCardRecord ADD fchrMemo nvarchar(200) NULL;
ALTER TABLE StoredCardRecord ADD fchrMaker nvarchar(50) NULL;
ALTER TABLE StoredCardRecord ADD fchrItems nvarchar(500) NULL;
ALTER TABLE StoredCardRecord ADD fchrRechargePloyID varchar(50) NULL;
ALTER TABLE StoredCardRecord ADD fbitUE bit NULL;

CREATE TABLE StoredCardOperatingLog (
    fchrStoredCardID varchar(50) NULL,
    fdtmOperatingDate datetime NULL,
    ftinType tinyint NULL,
    fchrOperater nvarchar(50) NULL,
    fchrNewStoredCardID varchar(50) NULL,
    fchrGatheringVouchDetailID varchar(50) NULL
);
