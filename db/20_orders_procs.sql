-- 20_orders_procs.sql: the stored procedures of the Order side (MariaDB 10.11), called from
-- src/Order*.vb, Orders.vb, Order_Methods.vb, Tickets.vb, Session*.vb, Concessions.vb, Vss/*,
-- Services/*, OfflineTask.vb, SalesSrvrProxy.vb, Utility.vb ... through the SQL Server stand-in.
-- Conventions: parameter names are the callers' names without '@' (the stand-in matches them
-- case-insensitively and passes NULL for a parameter left out); Output/InputOutput parameters are
-- INOUT; a procedure whose return value the caller reads (ExecuteReturnCmd) has OUT RETURN_VALUE.
-- Where a caller reads the rows affected (ExecuteCmd), the statement that does the work is the last
-- one of the procedure. Column references inside procedures are qualified with a table alias,
-- because a parameter of the same name would otherwise win over the column.
-- Tables: db/10_orders_tables.sql; the catalogue tables (tblCinema, tblSessions, ...) are in
-- db/11_catalogue_tables.sql.

SET NAMES utf8mb4;

DELIMITER $$

-- Parses the date text that src builds itself ("MM/dd/yyyy HH:mm:ss" from DataServices.SQLStr,
-- "yyyy-MM-dd HH:mm:ss", "yyyyMMddHHmmss", "yyyyMMdd"); NULL or '' gives NULL.
DROP FUNCTION IF EXISTS fnOrdParseDate$$
CREATE FUNCTION fnOrdParseDate(v VARCHAR(64)) RETURNS DATETIME DETERMINISTIC
BEGIN
    DECLARE s VARCHAR(64) DEFAULT TRIM(BOTH '''' FROM TRIM(COALESCE(v, '')));
    IF s = '' THEN RETURN NULL; END IF;
    IF s REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4}' THEN
        IF s REGEXP '[AaPp][Mm]$' THEN
            RETURN STR_TO_DATE(s, '%c/%e/%Y %l:%i:%s %p');
        END IF;
        RETURN STR_TO_DATE(s, IF(LENGTH(s) > 10, '%c/%e/%Y %H:%i:%s', '%c/%e/%Y'));
    END IF;
    IF s REGEXP '^[0-9]{14}$' THEN RETURN STR_TO_DATE(s, '%Y%m%d%H%i%s'); END IF;
    IF s REGEXP '^[0-9]{8}$' THEN RETURN STR_TO_DATE(s, '%Y%m%d'); END IF;
    RETURN CAST(s AS DATETIME);
END$$

-- =============================================================================================
-- Load and save a user's working order
-- =============================================================================================

-- Order header of a user (Order.LoadFromDatabase.vb LoadOrder, Order.Cancellation.vb MoveOrderForCancelling,
-- DataServices.LoyaltyQueries.vb GetCurrentSessionIdForInProgressOrder).
DROP PROCEDURE IF EXISTS spGetOrder$$
CREATE PROCEDURE spGetOrder(IN UserId VARCHAR(64))
BEGIN
    SELECT o.* FROM tblOrder o WHERE o.Order_strUserId = UserId;
END$$

-- Ticket lines, grouped by session in the order the sessions were added, package sub tickets
-- together (LoadOrder groups on a change of session id and package group number).
DROP PROCEDURE IF EXISTS spGetOrderDetail$$
CREATE PROCEDURE spGetOrderDetail(IN UserId VARCHAR(64))
BEGIN
    SELECT t.*
    FROM tblOrderTicket t
    JOIN (SELECT x.OrderT_intSessionId, MIN(x.OrderT_intTicketId) AS FirstTicketId
          FROM tblOrderTicket x WHERE x.Order_strUserId = UserId
          GROUP BY x.OrderT_intSessionId) s ON s.OrderT_intSessionId = t.OrderT_intSessionId
    WHERE t.Order_strUserId = UserId
    ORDER BY s.FirstTicketId, t.OrderT_intPackageGroupNo, t.OrderT_intSequence, t.OrderT_intTicketId;
END$$

-- Inventory lines, package items together by package group number.
DROP PROCEDURE IF EXISTS spGetOrderInvDetail$$
CREATE PROCEDURE spGetOrderInvDetail(IN UserId VARCHAR(64))
BEGIN
    SELECT i.*
    FROM tblOrderInventory i
    WHERE i.Order_strUserId = UserId
    ORDER BY i.OrderI_intPackageGroupNo, COALESCE(i.OrderI_intItemSequence, 0), i.OrderI_intInventoryId;
END$$

DROP PROCEDURE IF EXISTS spGetOrderInvPackageChildren$$
CREATE PROCEDURE spGetOrderInvPackageChildren(IN InventoryId INT)
BEGIN
    SELECT c.OrderIPC_intId, c.OrderI_intInventoryId, c.Item_strItemId, c.OrderIPC_intPriceInCents,
           c.OrderIPC_intQty, c.OrderIPC_strParentAlternateItemId
    FROM tblOrderInvPackageChild c
    WHERE c.OrderI_intInventoryId = InventoryId
    ORDER BY c.OrderIPC_intId;
END$$

DROP PROCEDURE IF EXISTS spGetOrderDeliveryDetail$$
CREATE PROCEDURE spGetOrderDeliveryDetail(IN UserId VARCHAR(64))
BEGIN
    SELECT d.* FROM tblOrderDelivery d WHERE d.Order_strUserId = UserId ORDER BY d.OrderD_intDeliveryId;
END$$

-- Saves the order header (Order.SeatSelection.vb UpdateHeaderDbRecord); the caller needs rows affected >= 1.
DROP PROCEDURE IF EXISTS spSaveOrder$$
CREATE PROCEDURE spSaveOrder(
    IN UserId                             VARCHAR(64),
    IN Order_strCustomerId                VARCHAR(32),
    IN Order_strClientId                  VARCHAR(32),
    IN Order_strCinemaId                  VARCHAR(10),
    IN Order_strTransIdTemp               VARCHAR(64),
    IN Order_strBookingRef                VARCHAR(64),
    IN Order_intOrderValueinCents         INT,
    IN Order_intTicketValueinCents        INT,
    IN Order_intConcValueinCents          INT,
    IN Order_intBFeeValueinCents          INT,
    IN Order_intCalrevelBookingNumber     INT,
    IN Order_intCalrevelTransNumber       INT,
    IN Order_strFirstName                 VARCHAR(100),
    IN Order_strLastName                  VARCHAR(100),
    IN Order_strCustomMemberCode          VARCHAR(30),
    IN Order_strEmail                     VARCHAR(255),
    IN Order_strPhone                     VARCHAR(50),
    IN Order_intLtyTotalPointsTickets     INT,
    IN Order_intLtyTotalPointsConcessions INT,
    IN Order_intLtyTotalPointsBookingFees INT,
    IN Order_intOfflineTransNo            INT,
    IN Order_intNumPrintItems             INT,
    IN Order_strClientClass               VARCHAR(50),
    IN Order_intFreightValueinCents       INT,
    IN Order_strLastPromotionCode         VARCHAR(50),
    IN Order_strCalrevelBookingId         VARCHAR(64),
    IN Order_intCurrentSessionId          INT,
    IN Order_strAddress1                  VARCHAR(255),
    IN Order_strAddress2                  VARCHAR(255),
    IN Order_strZipCode                   VARCHAR(20),
    IN Order_strPhone2                    VARCHAR(50),
    IN Order_strGroupBookingId            VARCHAR(64),
    IN Order_strPickupComments            VARCHAR(1000),
    IN Order_intBookingFeeOverride        INT,
    IN Order_strBookingType               VARCHAR(1),
    IN Order_strPickupName                VARCHAR(255),
    IN Order_intTicketFeeValueInCents     INT)
BEGIN
    INSERT IGNORE INTO tblOrder (Order_strUserId, Order_dtmInitiated) VALUES (UserId, NOW());
    UPDATE tblOrder o SET
        o.Order_strCustomerId = COALESCE(Order_strCustomerId, ''),
        o.Order_strClientId = COALESCE(Order_strClientId, ''),
        o.Order_strCinemaId = COALESCE(Order_strCinemaId, ''),
        o.Order_strTransIdTemp = COALESCE(Order_strTransIdTemp, ''),
        o.Order_strBookingRef = COALESCE(Order_strBookingRef, ''),
        o.Order_intOrderValueinCents = COALESCE(Order_intOrderValueinCents, 0),
        o.Order_intTicketValueinCents = COALESCE(Order_intTicketValueinCents, 0),
        o.Order_intConcValueinCents = COALESCE(Order_intConcValueinCents, 0),
        o.Order_intBFeeValueinCents = COALESCE(Order_intBFeeValueinCents, 0),
        o.Order_intCalrevelBookingNumber = COALESCE(Order_intCalrevelBookingNumber, 0),
        o.Order_intCalrevelTransNumber = COALESCE(Order_intCalrevelTransNumber, 0),
        o.Order_strFirstName = Order_strFirstName,
        o.Order_strLastName = Order_strLastName,
        o.Order_strCustomMemberCode = Order_strCustomMemberCode,
        o.Order_strEmail = Order_strEmail,
        o.Order_strPhone = Order_strPhone,
        o.Order_intLtyTotalPointsTickets = Order_intLtyTotalPointsTickets,
        o.Order_intLtyTotalPointsConcessions = Order_intLtyTotalPointsConcessions,
        o.Order_intLtyTotalPointsBookingFees = Order_intLtyTotalPointsBookingFees,
        o.Order_intOfflineTransNo = Order_intOfflineTransNo,
        o.Order_intNumPrintItems = Order_intNumPrintItems,
        o.Order_strClientClass = Order_strClientClass,
        o.Order_intFreightValueinCents = COALESCE(Order_intFreightValueinCents, 0),
        o.Order_strLastPromotionCode = Order_strLastPromotionCode,
        o.Order_strCalrevelBookingId = Order_strCalrevelBookingId,
        o.Order_intCurrentSessionId = NULLIF(Order_intCurrentSessionId, 0),
        o.Order_strAddress1 = Order_strAddress1,
        o.Order_strAddress2 = Order_strAddress2,
        o.Order_strZipCode = Order_strZipCode,
        o.Order_strPhone2 = Order_strPhone2,
        o.Order_strGroupBookingId = Order_strGroupBookingId,
        o.Order_strPickupComments = Order_strPickupComments,
        o.Order_intBookingFeeOverride = Order_intBookingFeeOverride,
        o.Order_strBookingType = Order_strBookingType,
        o.Order_strPickupName = Order_strPickupName,
        o.Order_intTicketFeeValueInCents = Order_intTicketFeeValueInCents,
        o.Order_dtmLastUpdated = NOW()
    WHERE o.Order_strUserId = UserId;
END$$

-- Saves one ticket line (Order.Persistence.vb PersistOrder): updates the line OrderT_intTicketId of this user
-- or adds a new one; returns the line's id (the caller treats < 1 as failure).
DROP PROCEDURE IF EXISTS spSaveOrderDetail$$
CREATE PROCEDURE spSaveOrderDetail(
    IN UserId                                VARCHAR(64),
    IN OrderT_intTicketId                    INT,
    IN OrderT_intSessionId                   INT,
    IN Price_strCode                         VARCHAR(20),
    IN OrderT_intTicketPriceInCents          INT,
    IN OrderT_strSeatsSelected               VARCHAR(1),
    IN OrderT_strSeatRowId                   VARCHAR(10),
    IN OrderT_strSeatNum                     VARCHAR(10),
    IN OrderT_intGridSeatRowId               INT,
    IN OrderT_intGridSeatNum                 INT,
    IN OrderT_intSequence                    INT,
    IN OrderT_intPackageGroupNo              INT,
    IN OrderT_strParentTTypeCode             VARCHAR(20),
    IN OrderT_strStatus                      VARCHAR(4),
    IN OrderT_dtmSessionDateTime             DATETIME,
    IN Price_strDescription                  VARCHAR(100),
    IN Price_strDescriptionAlt               VARCHAR(100),
    IN Price_strParentDescription            VARCHAR(100),
    IN Price_strParentDescriptionAlt         VARCHAR(100),
    IN OrderT_strMovieName                   VARCHAR(255),
    IN OrderT_strMovieNameAlt                VARCHAR(255),
    IN STax_strCode                          VARCHAR(10),
    IN OrderT_strLoyaltyRecognitionId        VARCHAR(50),
    IN OrderT_strLoyaltyBalanceTypeId        VARCHAR(50),
    IN OrderT_intLoyaltyPointsCost           INT,
    IN AreaCat_intSeq                        INT,
    IN OrderT_strVoucherBarcode              VARCHAR(100),
    IN IsSeatAllocationOn                    VARCHAR(1),
    IN OrderT_strLoyaltyTicket               VARCHAR(1),
    IN OrderT_strLoyaltyReward               VARCHAR(1),
    IN OrderT_strDistribName                 VARCHAR(100),
    IN OrderT_strScreenName                  VARCHAR(100),
    IN OrderT_intScreenNum                   INT,
    IN OrderT_strMemberCard                  VARCHAR(1),
    IN OrderT_strVoucherPIN                  VARCHAR(50),
    IN OrderT_intDiscountInCents             INT,
    IN OrderT_strDiscRptCode                 VARCHAR(50),
    IN OrderT_decDiscLtyPointsCost           DECIMAL(18,4),
    IN MMC_strName                           VARCHAR(100),
    IN OrderT_intBookingFeeOverride          INT,
    IN OrderT_intLoyaltyRecognitionSequence  INT,
    IN OrderT_strMovieID                     VARCHAR(20),
    IN OrderT_ThirdPartyMemberCardNumber     VARCHAR(100),
    IN OrderT_ThirdPartyMemberCardNumberHash VARCHAR(255),
    IN PromotionTT_intID                     INT,
    IN OrderT_PromotionGroupNumber           INT,
    IN OrderT_strTicketTypeHOPK              VARCHAR(50),
    IN OrderT_strFilmHOPK                    VARCHAR(50),
    IN OrderT_strFilmHOCode                  VARCHAR(50),
    IN OrderT_intVoucherRedemptionsRemaining INT,
    IN CinOperator_strCode                   VARCHAR(20),
    IN TPriceScheme_intId                    INT,
    IN OrderT_intTotalTicketFeeInCents       INT,
    IN Price_strRedemption                   VARCHAR(1),
    IN TType_strValidateOnline               VARCHAR(1),
    OUT RETURN_VALUE                         INT)
BEGIN
    DECLARE vId INT DEFAULT NULL;
    SELECT t.OrderT_intTicketId INTO vId FROM tblOrderTicket t
    WHERE t.OrderT_intTicketId = OrderT_intTicketId AND t.Order_strUserId = UserId;
    IF vId IS NULL THEN
        INSERT INTO tblOrderTicket (Order_strUserId) VALUES (UserId);
        SET vId = LAST_INSERT_ID();
    END IF;
    UPDATE tblOrderTicket t SET
        t.OrderT_intSessionId = COALESCE(OrderT_intSessionId, 0),
        t.Price_strCode = COALESCE(Price_strCode, ''),
        t.OrderT_intTicketPriceInCents = COALESCE(OrderT_intTicketPriceInCents, 0),
        t.OrderT_strSeatsSelected = COALESCE(OrderT_strSeatsSelected, 'N'),
        t.OrderT_strSeatRowId = COALESCE(OrderT_strSeatRowId, ''),
        t.OrderT_strSeatNum = COALESCE(OrderT_strSeatNum, ''),
        t.OrderT_intGridSeatRowId = COALESCE(OrderT_intGridSeatRowId, 0),
        t.OrderT_intGridSeatNum = COALESCE(OrderT_intGridSeatNum, 0),
        t.OrderT_intSequence = COALESCE(OrderT_intSequence, 0),
        t.OrderT_intPackageGroupNo = COALESCE(OrderT_intPackageGroupNo, 0),
        t.OrderT_strParentTTypeCode = COALESCE(OrderT_strParentTTypeCode, ''),
        t.OrderT_strStatus = COALESCE(OrderT_strStatus, ''),
        t.OrderT_dtmSessionDateTime = OrderT_dtmSessionDateTime,
        t.Price_strDescription = COALESCE(Price_strDescription, ''),
        t.Price_strDescriptionAlt = COALESCE(Price_strDescriptionAlt, ''),
        t.Price_strParentDescription = COALESCE(Price_strParentDescription, ''),
        t.Price_strParentDescriptionAlt = COALESCE(Price_strParentDescriptionAlt, ''),
        t.OrderT_strMovieName = COALESCE(OrderT_strMovieName, ''),
        t.OrderT_strMovieNameAlt = OrderT_strMovieNameAlt,
        t.STax_strCode = STax_strCode,
        t.OrderT_strLoyaltyRecognitionId = OrderT_strLoyaltyRecognitionId,
        t.OrderT_strLoyaltyBalanceTypeId = OrderT_strLoyaltyBalanceTypeId,
        t.OrderT_intLoyaltyPointsCost = OrderT_intLoyaltyPointsCost,
        t.AreaCat_intSeq = AreaCat_intSeq,
        t.OrderT_strVoucherBarcode = OrderT_strVoucherBarcode,
        t.OrderT_strSeatAllocationOn = IsSeatAllocationOn,
        t.OrderT_strLoyaltyTicket = OrderT_strLoyaltyTicket,
        t.OrderT_strLoyaltyReward = OrderT_strLoyaltyReward,
        t.OrderT_strDistribName = OrderT_strDistribName,
        t.OrderT_strScreenName = OrderT_strScreenName,
        t.OrderT_intScreenNum = OrderT_intScreenNum,
        t.OrderT_strMemberCard = OrderT_strMemberCard,
        t.OrderT_strVoucherPIN = OrderT_strVoucherPIN,
        t.OrderT_intDiscountInCents = COALESCE(OrderT_intDiscountInCents, 0),
        t.OrderT_strDiscRptCode = OrderT_strDiscRptCode,
        t.OrderT_decDiscLtyPointsCost = OrderT_decDiscLtyPointsCost,
        t.MMC_strName = MMC_strName,
        t.OrderT_intBookingFeeOverride = OrderT_intBookingFeeOverride,
        t.OrderT_intLoyaltyRecognitionSequence = OrderT_intLoyaltyRecognitionSequence,
        t.OrderT_strMovieID = OrderT_strMovieID,
        t.OrderT_ThirdPartyMemberCardNumber = OrderT_ThirdPartyMemberCardNumber,
        t.OrderT_ThirdPartyMemberCardNumberHash = OrderT_ThirdPartyMemberCardNumberHash,
        t.PromotionTT_intID = PromotionTT_intID,
        t.OrderT_PromotionGroupNumber = OrderT_PromotionGroupNumber,
        t.OrderT_strTicketTypeHOPK = OrderT_strTicketTypeHOPK,
        t.OrderT_strFilmHOPK = OrderT_strFilmHOPK,
        t.OrderT_strFilmHOCode = OrderT_strFilmHOCode,
        t.OrderT_intVoucherRedemptionsRemaining = OrderT_intVoucherRedemptionsRemaining,
        t.CinOperator_strCode = CinOperator_strCode,
        t.TPriceScheme_intId = TPriceScheme_intId,
        t.OrderT_intTotalTicketFeeInCents = OrderT_intTotalTicketFeeInCents,
        t.Price_strRedemption = Price_strRedemption,
        t.TType_strValidateOnline = TType_strValidateOnline
    WHERE t.OrderT_intTicketId = vId;
    SET RETURN_VALUE = vId;
END$$

-- Saves one inventory line (standalone or package concession); returns the line's id.
DROP PROCEDURE IF EXISTS spSaveOrderInvDetail$$
CREATE PROCEDURE spSaveOrderInvDetail(
    IN UserId                                  VARCHAR(64),
    IN OrderI_intInventoryId                   INT,
    IN Item_strItemId                          VARCHAR(20),
    IN OrderI_intPriceInCents                  INT,
    IN OrderI_intQty                           INT,
    IN OrderI_intSequence                      INT,
    IN OrderI_intPackageGroupNo                INT,
    IN OrderI_strParentTTypeCode               VARCHAR(20),
    IN OrderI_strStatus                        VARCHAR(4),
    IN Item_strItemDescription                 VARCHAR(255),
    IN Item_strItemDescriptionAlt              VARCHAR(255),
    IN STax_strCode                            VARCHAR(10),
    IN OrderI_intSessionId                     INT,
    IN OrderI_strDeliveryCode                  VARCHAR(40),
    IN OrderI_strBackOrdered                   VARCHAR(1),
    IN OrderI_strShippingCode                  VARCHAR(20),
    IN OrderI_strVoucherBarcode                VARCHAR(100),
    IN OrderI_strPromoCode                     VARCHAR(50),
    IN OrderI_strPromoRptCode                  VARCHAR(50),
    IN OrderI_intDiscountInCents               INT,
    IN OrderI_intDiscountQty                   INT,
    IN OrderI_strDiscRptCode                   VARCHAR(50),
    IN OrderI_decDiscLtyPointsCost             DECIMAL(18,4),
    IN OrderI_strGetBarcodeFromVGC             VARCHAR(1),
    IN OrderI_intItemSequence                  INT,
    IN OrderI_intLoyaltyRecognitionId          VARCHAR(50),
    IN OrderI_strIsLoyaltyMembershipActivation VARCHAR(1),
    IN OrderI_intLoyaltyRecognitionSequence    INT,
    IN OrderI_strPurchaseType                  VARCHAR(20),
    IN Item_strMasterItemCode                  VARCHAR(50),
    IN OrderI_strItemHOPK                      VARCHAR(50),
    IN OrderI_strParentItemId                  VARCHAR(20),
    IN OrderI_strParentMasterItemCode          VARCHAR(50),
    OUT RETURN_VALUE                           INT)
BEGIN
    DECLARE vId INT DEFAULT NULL;
    SELECT i.OrderI_intInventoryId INTO vId FROM tblOrderInventory i
    WHERE i.OrderI_intInventoryId = OrderI_intInventoryId AND i.Order_strUserId = UserId;
    IF vId IS NULL THEN
        INSERT INTO tblOrderInventory (Order_strUserId) VALUES (UserId);
        SET vId = LAST_INSERT_ID();
    END IF;
    UPDATE tblOrderInventory i SET
        i.Item_strItemId = COALESCE(Item_strItemId, ''),
        i.OrderI_intPriceInCents = COALESCE(OrderI_intPriceInCents, 0),
        i.OrderI_intQty = COALESCE(OrderI_intQty, 0),
        i.OrderI_intSequence = COALESCE(OrderI_intSequence, 0),
        i.OrderI_intPackageGroupNo = COALESCE(OrderI_intPackageGroupNo, 0),
        i.OrderI_strParentTTypeCode = COALESCE(OrderI_strParentTTypeCode, ''),
        i.OrderI_strStatus = COALESCE(OrderI_strStatus, ''),
        i.Item_strItemDescription = COALESCE(Item_strItemDescription, ''),
        i.Item_strItemDescriptionAlt = COALESCE(Item_strItemDescriptionAlt, ''),
        i.STax_strCode = STax_strCode,
        i.OrderI_intSessionId = NULLIF(OrderI_intSessionId, 0),
        i.OrderI_strDeliveryCode = OrderI_strDeliveryCode,
        i.OrderI_strBackOrdered = OrderI_strBackOrdered,
        i.OrderI_strShippingCode = OrderI_strShippingCode,
        i.OrderI_strVoucherBarcode = OrderI_strVoucherBarcode,
        i.OrderI_strPromoCode = OrderI_strPromoCode,
        i.OrderI_strPromoRptCode = OrderI_strPromoRptCode,
        i.OrderI_intDiscountInCents = COALESCE(OrderI_intDiscountInCents, 0),
        i.OrderI_intDiscountQty = COALESCE(OrderI_intDiscountQty, 0),
        i.OrderI_strDiscRptCode = OrderI_strDiscRptCode,
        i.OrderI_decDiscLtyPointsCost = OrderI_decDiscLtyPointsCost,
        i.OrderI_strGetBarcodeFromVGC = OrderI_strGetBarcodeFromVGC,
        i.OrderI_intItemSequence = OrderI_intItemSequence,
        i.OrderI_intLoyaltyRecognitionId = OrderI_intLoyaltyRecognitionId,
        i.OrderI_strIsLoyaltyMembershipActivation = OrderI_strIsLoyaltyMembershipActivation,
        i.OrderI_intLoyaltyRecognitionSequence = OrderI_intLoyaltyRecognitionSequence,
        i.OrderI_strPurchaseType = OrderI_strPurchaseType,
        i.Item_strMasterItemCode = Item_strMasterItemCode,
        i.OrderI_strItemHOPK = OrderI_strItemHOPK,
        i.OrderI_strParentItemId = NULLIF(OrderI_strParentItemId, ''),
        i.OrderI_strParentMasterItemCode = OrderI_strParentMasterItemCode
    WHERE i.OrderI_intInventoryId = vId;
    SET RETURN_VALUE = vId;
END$$

DROP PROCEDURE IF EXISTS spDeleteOrderInvPackageChildren$$
CREATE PROCEDURE spDeleteOrderInvPackageChildren(IN OrderI_intInventoryId INT, OUT RETURN_VALUE INT)
BEGIN
    DELETE c FROM tblOrderInvPackageChild c WHERE c.OrderI_intInventoryId = OrderI_intInventoryId;
    SET RETURN_VALUE = 0;
END$$

-- Adds one child item of a concession package; returns its id.
DROP PROCEDURE IF EXISTS spAddOrderInvPackageChild$$
CREATE PROCEDURE spAddOrderInvPackageChild(
    IN OrderI_intInventoryId             INT,
    IN Item_strItemId                    VARCHAR(20),
    IN OrderIPC_intPriceInCents          INT,
    IN OrderIPC_intQty                   INT,
    IN OrderIPC_strParentAlternateItemId VARCHAR(20),
    IN Order_strUserId                   VARCHAR(64),
    OUT RETURN_VALUE                     INT)
BEGIN
    INSERT INTO tblOrderInvPackageChild (OrderI_intInventoryId, Order_strUserId, Item_strItemId,
        OrderIPC_intPriceInCents, OrderIPC_intQty, OrderIPC_strParentAlternateItemId)
    VALUES (OrderI_intInventoryId, Order_strUserId, Item_strItemId, OrderIPC_intPriceInCents,
        OrderIPC_intQty, NULLIF(OrderIPC_strParentAlternateItemId, ''));
    SET RETURN_VALUE = LAST_INSERT_ID();
END$$

-- Saves one delivery line; returns its id.
DROP PROCEDURE IF EXISTS spSaveOrderDeliveryDetail$$
CREATE PROCEDURE spSaveOrderDeliveryDetail(
    IN UserId                        VARCHAR(64),
    IN OrderD_intDeliveryId          INT,
    IN OrderD_strDeliveryCode        VARCHAR(40),
    IN OrderD_strDeliveryMethod      VARCHAR(20),
    IN OrderD_strDeliveryComments    VARCHAR(1000),
    IN OrderD_strGiftMessage         VARCHAR(1000),
    IN OrderD_strIsGiftWrapped       VARCHAR(1),
    IN OrderD_strBillingName         VARCHAR(100),
    IN OrderD_strBillingCompanyName  VARCHAR(100),
    IN OrderD_strBillingAddress1     VARCHAR(255),
    IN OrderD_strBillingAddress2     VARCHAR(255),
    IN OrderD_strBillingAddress3     VARCHAR(255),
    IN OrderD_strBillingAddress4     VARCHAR(255),
    IN OrderD_strBillingTown         VARCHAR(100),
    IN OrderD_strBillingCountry      VARCHAR(100),
    IN OrderD_strBillingPostcode     VARCHAR(20),
    IN OrderD_strBillingPhoneNumber  VARCHAR(50),
    IN OrderD_strBillingEmail        VARCHAR(255),
    IN OrderD_strDeliveryName        VARCHAR(100),
    IN OrderD_strDeliveryCompanyName VARCHAR(100),
    IN OrderD_strDeliveryAddress1    VARCHAR(255),
    IN OrderD_strDeliveryAddress2    VARCHAR(255),
    IN OrderD_strDeliveryAddress3    VARCHAR(255),
    IN OrderD_strDeliveryAddress4    VARCHAR(255),
    IN OrderD_strDeliveryTown        VARCHAR(100),
    IN OrderD_strDeliveryCountry     VARCHAR(100),
    IN OrderD_strDeliveryPostcode    VARCHAR(20),
    IN OrderD_strDeliveryPhoneNumber VARCHAR(50),
    IN OrderD_strDeliveryEmail       VARCHAR(255),
    OUT RETURN_VALUE                 INT)
BEGIN
    DECLARE vId INT DEFAULT NULL;
    SELECT d.OrderD_intDeliveryId INTO vId FROM tblOrderDelivery d
    WHERE d.OrderD_intDeliveryId = OrderD_intDeliveryId AND d.Order_strUserId = UserId;
    IF vId IS NULL THEN
        INSERT INTO tblOrderDelivery (Order_strUserId) VALUES (UserId);
        SET vId = LAST_INSERT_ID();
    END IF;
    UPDATE tblOrderDelivery d SET
        d.OrderD_strDeliveryCode = COALESCE(OrderD_strDeliveryCode, ''),
        d.OrderD_strDeliveryMethod = COALESCE(OrderD_strDeliveryMethod, ''),
        d.OrderD_strDeliveryComments = COALESCE(OrderD_strDeliveryComments, ''),
        d.OrderD_strGiftMessage = COALESCE(OrderD_strGiftMessage, ''),
        d.OrderD_strIsGiftWrapped = COALESCE(OrderD_strIsGiftWrapped, 'N'),
        d.OrderD_strBillingName = COALESCE(OrderD_strBillingName, ''),
        d.OrderD_strBillingCompanyName = COALESCE(OrderD_strBillingCompanyName, ''),
        d.OrderD_strBillingAddress1 = COALESCE(OrderD_strBillingAddress1, ''),
        d.OrderD_strBillingAddress2 = COALESCE(OrderD_strBillingAddress2, ''),
        d.OrderD_strBillingAddress3 = COALESCE(OrderD_strBillingAddress3, ''),
        d.OrderD_strBillingAddress4 = COALESCE(OrderD_strBillingAddress4, ''),
        d.OrderD_strBillingTown = COALESCE(OrderD_strBillingTown, ''),
        d.OrderD_strBillingCountry = COALESCE(OrderD_strBillingCountry, ''),
        d.OrderD_strBillingPostcode = COALESCE(OrderD_strBillingPostcode, ''),
        d.OrderD_strBillingPhoneNumber = COALESCE(OrderD_strBillingPhoneNumber, ''),
        d.OrderD_strBillingEmail = COALESCE(OrderD_strBillingEmail, ''),
        d.OrderD_strDeliveryName = COALESCE(OrderD_strDeliveryName, ''),
        d.OrderD_strDeliveryCompanyName = COALESCE(OrderD_strDeliveryCompanyName, ''),
        d.OrderD_strDeliveryAddress1 = COALESCE(OrderD_strDeliveryAddress1, ''),
        d.OrderD_strDeliveryAddress2 = COALESCE(OrderD_strDeliveryAddress2, ''),
        d.OrderD_strDeliveryAddress3 = COALESCE(OrderD_strDeliveryAddress3, ''),
        d.OrderD_strDeliveryAddress4 = COALESCE(OrderD_strDeliveryAddress4, ''),
        d.OrderD_strDeliveryTown = COALESCE(OrderD_strDeliveryTown, ''),
        d.OrderD_strDeliveryCountry = COALESCE(OrderD_strDeliveryCountry, ''),
        d.OrderD_strDeliveryPostcode = COALESCE(OrderD_strDeliveryPostcode, ''),
        d.OrderD_strDeliveryPhoneNumber = COALESCE(OrderD_strDeliveryPhoneNumber, ''),
        d.OrderD_strDeliveryEmail = COALESCE(OrderD_strDeliveryEmail, '')
    WHERE d.OrderD_intDeliveryId = vId;
    SET RETURN_VALUE = vId;
END$$

-- Removes a user's working order and its lines (payment failure, cancel, temporary orders).
DROP PROCEDURE IF EXISTS spDeleteOrder$$
CREATE PROCEDURE spDeleteOrder(IN UserId VARCHAR(64))
BEGIN
    DELETE c FROM tblOrderInvPackageChild c
        JOIN tblOrderInventory i ON i.OrderI_intInventoryId = c.OrderI_intInventoryId
        WHERE i.Order_strUserId = UserId;
    DELETE c FROM tblOrderInvPackageChild c WHERE c.Order_strUserId = UserId;
    DELETE t FROM tblOrderTicket t WHERE t.Order_strUserId = UserId;
    DELETE i FROM tblOrderInventory i WHERE i.Order_strUserId = UserId;
    DELETE d FROM tblOrderDelivery d WHERE d.Order_strUserId = UserId;
    DELETE p FROM tblOrderPayment p WHERE p.Order_strUserId = UserId;
    DELETE o FROM tblOrder o WHERE o.Order_strUserId = UserId;
END$$

-- Drops the tickets (and the package concessions) of one session from a user's order.
DROP PROCEDURE IF EXISTS spDeleteOrderSession$$
CREATE PROCEDURE spDeleteOrderSession(IN UserId VARCHAR(64), IN SessionId INT)
BEGIN
    DELETE c FROM tblOrderInvPackageChild c
        JOIN tblOrderInventory i ON i.OrderI_intInventoryId = c.OrderI_intInventoryId
        WHERE i.Order_strUserId = UserId AND i.OrderI_intSessionId = SessionId
          AND i.OrderI_strParentTTypeCode <> '';
    DELETE i FROM tblOrderInventory i
        WHERE i.Order_strUserId = UserId AND i.OrderI_intSessionId = SessionId
          AND i.OrderI_strParentTTypeCode <> '';
    UPDATE tblOrder o SET o.Order_intCurrentSessionId = NULL
        WHERE o.Order_strUserId = UserId AND o.Order_intCurrentSessionId = SessionId;
    DELETE t FROM tblOrderTicket t WHERE t.Order_strUserId = UserId AND t.OrderT_intSessionId = SessionId;
END$$

-- Resets the last updated time of the user's order and returns it (Order.ActionCalrevelPayment.vb TransContinue).
DROP PROCEDURE IF EXISTS spTransContinue$$
CREATE PROCEDURE spTransContinue(IN UserId VARCHAR(64))
BEGIN
    UPDATE tblOrder o SET o.Order_dtmLastUpdated = NOW() WHERE o.Order_strUserId = UserId;
    SELECT o.Order_dtmLastUpdated FROM tblOrder o WHERE o.Order_strUserId = UserId;
END$$

-- The cinema's row with its Sales Server settings (server name, database name, web service use and
-- URL, timeout, pay web service, loyalty and voucher settings: callers read them by name).
DROP PROCEDURE IF EXISTS spGetCinemaServerName$$
CREATE PROCEDURE spGetCinemaServerName(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT c.* FROM tblCinema c WHERE c.Cinema_strID = Cinema_strID;
END$$

-- Offline mode and state of a cinema; no row means online (SalesSrvrProxy.GetVSS).
DROP PROCEDURE IF EXISTS spGetCinemaOfflineState$$
CREATE PROCEDURE spGetCinemaOfflineState(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT co.Cinema_strID, co.Cinema_strOfflineMode, co.Cinema_strOfflineState,
           co.Cinema_curOfflineBFeePerTicket
    FROM tblCinemaOffline co WHERE co.Cinema_strID = Cinema_strID;
END$$

-- Error log (Utility.WriteLogToDB): selects 0 on success (the caller reads the scalar).
DROP PROCEDURE IF EXISTS spLogCalrevelWebClientError$$
CREATE PROCEDURE spLogCalrevelWebClientError(
    IN Log_strSource        VARCHAR(255),
    IN Log_strVersion       VARCHAR(50),
    IN Log_strLoggingMethod VARCHAR(255),
    IN Log_dtmDateTime      DATETIME,
    IN Log_strDetail        LONGTEXT,
    IN Log_strTicketDetail  LONGTEXT,
    IN Log_strSalesChannel  VARCHAR(50),
    IN Log_strServerName    VARCHAR(100))
BEGIN
    INSERT INTO tblCalrevelWebClientErrorLog (Log_strSource, Log_strVersion, Log_strLoggingMethod,
        Log_dtmDateTime, Log_strDetail, Log_strTicketDetail, Log_strSalesChannel, Log_strServerName)
    VALUES (Log_strSource, Log_strVersion, Log_strLoggingMethod, COALESCE(Log_dtmDateTime, NOW()),
        Log_strDetail, Log_strTicketDetail, Log_strSalesChannel, Log_strServerName);
    SELECT 0 AS Result;
END$$

-- Activity trace (Utility.LogTraceToDatabase): selects 0 on success.
DROP PROCEDURE IF EXISTS spLogWebClientTrace$$
CREATE PROCEDURE spLogWebClientTrace(
    IN ActivityLog_dtmActivityStart DATETIME(3),
    IN ActivityLog_dtmActivityEnd   DATETIME(3),
    IN ActivityLog_strCookie        VARCHAR(255),
    IN ActivityLog_strTransIdTemp   VARCHAR(64),
    IN ActivityLog_strType          VARCHAR(20),
    IN ActivityLog_strAction        LONGTEXT,
    IN ActivityLog_strError         VARCHAR(1),
    IN ActivityLog_strStep          VARCHAR(10))
BEGIN
    INSERT INTO tblWebClientActivityLog (ActivityLog_dtmActivityStart, ActivityLog_dtmActivityEnd,
        ActivityLog_strCookie, ActivityLog_strTransIdTemp, ActivityLog_strType, ActivityLog_strAction,
        ActivityLog_strError, ActivityLog_strStep)
    VALUES (ActivityLog_dtmActivityStart, ActivityLog_dtmActivityEnd, ActivityLog_strCookie,
        ActivityLog_strTransIdTemp, ActivityLog_strType, ActivityLog_strAction, ActivityLog_strError,
        ActivityLog_strStep);
    SELECT 0 AS Result;
END$$

-- =============================================================================================
-- Seats of sessions (online and offline), order history on payment
-- =============================================================================================

-- Sets a session's seats available to the value the Sales Server reported (Order.ActionCalrevelPayment.vb).
DROP PROCEDURE IF EXISTS spUpdateSeatsAvailable$$
CREATE PROCEDURE spUpdateSeatsAvailable(IN Cinema_strID VARCHAR(10), IN Session_intID INT, IN SeatsAvailable INT)
BEGIN
    UPDATE tblSessions s SET s.Session_decSeats_Available = GREATEST(COALESCE(SeatsAvailable, 0), 0)
    WHERE s.Cinema_strID = Cinema_strID AND s.Session_intID = Session_intID;
END$$

-- Gives the seats of a user's tickets in one session back to the session.
DROP PROCEDURE IF EXISTS spReleaseOrderSessionSeats$$
CREATE PROCEDURE spReleaseOrderSessionSeats(IN Order_strUserId VARCHAR(64), IN Session_intID INT)
BEGIN
    DECLARE vCinema VARCHAR(10) DEFAULT NULL;
    DECLARE vCount INT DEFAULT 0;
    SELECT o.Order_strCinemaId INTO vCinema FROM tblOrder o WHERE o.Order_strUserId = Order_strUserId;
    SELECT COUNT(*) INTO vCount FROM tblOrderTicket t
    WHERE t.Order_strUserId = Order_strUserId AND t.OrderT_intSessionId = Session_intID
      AND t.OrderT_strStatus NOT IN ('D', 'BD');
    UPDATE tblSessions s SET s.Session_decSeats_Available = s.Session_decSeats_Available + vCount
    WHERE vCount > 0 AND s.Cinema_strID = vCinema AND s.Session_intID = Session_intID;
END$$

-- Seats available of a session while the cinema is offline (scalar).
DROP PROCEDURE IF EXISTS spGetOfflineSeatAvail$$
CREATE PROCEDURE spGetOfflineSeatAvail(IN Cinema_strID VARCHAR(10), IN Session_strID VARCHAR(10))
BEGIN
    SELECT CAST(s.Session_decSeats_Available AS SIGNED) AS SeatsAvailable
    FROM tblSessions s WHERE s.Cinema_strID = Cinema_strID AND s.Session_strID = Session_strID;
END$$

-- Seats sold offline in a session (scalar).
DROP PROCEDURE IF EXISTS spGetOfflineSeatSold$$
CREATE PROCEDURE spGetOfflineSeatSold(IN Cinema_strID VARCHAR(10), IN Session_strID VARCHAR(10))
BEGIN
    SELECT CAST(COALESCE(SUM(x.OfflineSS_intSold), 0) AS SIGNED) AS SeatsSold
    FROM tblOfflineSeatSold x
    WHERE x.Cinema_strID = Cinema_strID AND CAST(x.Session_lngSessionId AS CHAR) = Session_strID;
END$$

-- Records seats sold offline and takes them off the session; returns 1 if too few seats are left.
DROP PROCEDURE IF EXISTS spSetOfflineSeatSold$$
CREATE PROCEDURE spSetOfflineSeatSold(IN Cinema_strID VARCHAR(10), IN Session_lngSessionId INT,
    IN Sold INT, IN Order_intOfflineTransNo INT, OUT RETURN_VALUE INT)
BEGIN
    DECLARE vAvail INT DEFAULT NULL;
    SELECT CAST(s.Session_decSeats_Available AS SIGNED) INTO vAvail FROM tblSessions s
    WHERE s.Cinema_strID = Cinema_strID AND s.Session_intID = Session_lngSessionId FOR UPDATE;
    IF vAvail IS NULL OR vAvail < COALESCE(Sold, 0) THEN
        SET RETURN_VALUE = 1;
    ELSE
        UPDATE tblSessions s SET s.Session_decSeats_Available = s.Session_decSeats_Available - Sold
        WHERE s.Cinema_strID = Cinema_strID AND s.Session_intID = Session_lngSessionId;
        INSERT INTO tblOfflineSeatSold (Cinema_strID, Session_lngSessionId, Order_intOfflineTransNo, OfflineSS_intSold)
        VALUES (Cinema_strID, Session_lngSessionId, COALESCE(Order_intOfflineTransNo, 0), COALESCE(Sold, 0));
        SET RETURN_VALUE = 0;
    END IF;
END$$

-- Gives back the seats sold offline by one offline transaction (one session, or all of them when
-- the session is left out: OfflineTask.vb); returns 0.
DROP PROCEDURE IF EXISTS spReleaseOfflineSessionSeats$$
CREATE PROCEDURE spReleaseOfflineSessionSeats(IN Cinema_strID VARCHAR(10), IN Order_intOfflineTransNo INT,
    IN Session_lngSessionId INT, OUT RETURN_VALUE INT)
BEGIN
    UPDATE tblSessions s
    JOIN (SELECT x.Session_lngSessionId AS SessionId, SUM(x.OfflineSS_intSold) AS Sold
          FROM tblOfflineSeatSold x
          WHERE x.Cinema_strID = Cinema_strID AND x.Order_intOfflineTransNo = Order_intOfflineTransNo
            AND (Session_lngSessionId IS NULL OR x.Session_lngSessionId = Session_lngSessionId)
          GROUP BY x.Session_lngSessionId) r ON r.SessionId = s.Session_intID
    SET s.Session_decSeats_Available = s.Session_decSeats_Available + r.Sold
    WHERE s.Cinema_strID = Cinema_strID;
    DELETE x FROM tblOfflineSeatSold x
    WHERE x.Cinema_strID = Cinema_strID AND x.Order_intOfflineTransNo = Order_intOfflineTransNo
      AND (Session_lngSessionId IS NULL OR x.Session_lngSessionId = Session_lngSessionId);
    SET RETURN_VALUE = 0;
END$$

-- Writes the paid (or booked) order into the history (Order.BookingEdit.vb PersistSale): header, ticket,
-- inventory (with package children), delivery and payment lines. @ReturnID gets the history id.
-- An order reloaded from a history row (spReloadOrder) rewrites that row instead of adding one.
-- The working order stays in place for the confirmation steps.
DROP PROCEDURE IF EXISTS spSaveOrderHistory$$
CREATE PROCEDURE spSaveOrderHistory(IN UserId VARCHAR(64), IN CardNumber VARCHAR(50),
    IN PaidBooking VARCHAR(1), INOUT ReturnID INT)
BEGIN
    DECLARE vId INT DEFAULT NULL;
    DECLARE vOldHist INT DEFAULT NULL;
    DECLARE vExisting CHAR(1) DEFAULT 'N';
    DECLARE vFound INT DEFAULT 0;
    DECLARE vDone INT DEFAULT 0;
    DECLARE vInvId INT;
    DECLARE vNewInvId INT;
    DECLARE curInv CURSOR FOR
        SELECT i.OrderI_intInventoryId FROM tblOrderInventory i
        WHERE i.Order_strUserId = UserId ORDER BY i.OrderI_intInventoryId;
    DECLARE CONTINUE HANDLER FOR NOT FOUND SET vDone = 1;

    SELECT COUNT(*), MAX(o.Order_intOrderHistoryId), MAX(o.Order_strExistingBooking)
      INTO vFound, vOldHist, vExisting
    FROM tblOrder o WHERE o.Order_strUserId = UserId;

    IF vFound = 0 THEN
        SET ReturnID = 0;
    ELSE
        IF vExisting = 'Y' AND vOldHist IS NOT NULL
           AND EXISTS (SELECT 1 FROM tblOrderHistory h WHERE h.OrderH_intID = vOldHist) THEN
            SET vId = vOldHist;
            DELETE x FROM tblOrderTicketHistory x WHERE x.OrderH_intID = vId;
            DELETE x FROM tblOrderInventoryHistory x WHERE x.OrderH_intID = vId;
            DELETE x FROM tblOrderInvPackageChildHistory x WHERE x.OrderH_intID = vId;
            DELETE x FROM tblOrderDeliveryHistory x WHERE x.OrderH_intID = vId;
            DELETE x FROM tblOrderPaymentHistory x WHERE x.OrderH_intID = vId;
        ELSE
            INSERT INTO tblOrderHistory (OrderH_strUserId, OrderH_dtmInitiated) VALUES (UserId, NOW());
            SET vId = LAST_INSERT_ID();
        END IF;

        UPDATE tblOrderHistory h JOIN tblOrder o ON o.Order_strUserId = UserId SET
            h.OrderH_strUserId = o.Order_strUserId,
            h.OrderH_strCustomerId = o.Order_strCustomerId,
            h.OrderH_strClientId = o.Order_strClientId,
            h.OrderH_strCinemaId = o.Order_strCinemaId,
            h.OrderH_strTransIdTemp = o.Order_strTransIdTemp,
            h.OrderH_strBookingRef = o.Order_strBookingRef,
            h.OrderH_intOrderValueinCents = o.Order_intOrderValueinCents,
            h.OrderH_intTicketValueinCents = o.Order_intTicketValueinCents,
            h.OrderH_intConcValueinCents = o.Order_intConcValueinCents,
            h.OrderH_intBFeeValueinCents = o.Order_intBFeeValueinCents,
            h.OrderH_intFreightValueinCents = o.Order_intFreightValueinCents,
            h.OrderH_intTicketFeeValueInCents = o.Order_intTicketFeeValueInCents,
            h.OrderH_intBookingFeeOverride = o.Order_intBookingFeeOverride,
            h.OrderH_intCalrevelBookingNumber = o.Order_intCalrevelBookingNumber,
            h.OrderH_strCalrevelBookingId = o.Order_strCalrevelBookingId,
            h.OrderH_intCalrevelTransNumber = o.Order_intCalrevelTransNumber,
            h.OrderH_strFirstName = COALESCE(o.Order_strFirstName, ''),
            h.OrderH_strLastName = COALESCE(o.Order_strLastName, ''),
            h.OrderH_strCustomMemberCode = COALESCE(o.Order_strCustomMemberCode, ''),
            h.OrderH_strLoyaltyMemberId = COALESCE(NULLIF(o.Order_strCustomMemberCode, ''), NULLIF(o.Order_strCustomerId, '')),
            h.OrderH_strEmail = COALESCE(o.Order_strEmail, ''),
            h.OrderH_strPhone = COALESCE(o.Order_strPhone, ''),
            h.OrderH_strPhone2 = o.Order_strPhone2,
            h.OrderH_strAddress1 = o.Order_strAddress1,
            h.OrderH_strAddress2 = o.Order_strAddress2,
            h.OrderH_strZipCode = o.Order_strZipCode,
            h.OrderH_strPickupName = COALESCE(o.Order_strPickupName, ''),
            h.OrderH_strPickupComments = COALESCE(o.Order_strPickupComments, ''),
            h.OrderH_intLtyTotalPointsTickets = o.Order_intLtyTotalPointsTickets,
            h.OrderH_intLtyTotalPointsConcessions = o.Order_intLtyTotalPointsConcessions,
            h.OrderH_intLtyTotalPointsBookingFees = o.Order_intLtyTotalPointsBookingFees,
            h.OrderH_intOfflineTransNo = o.Order_intOfflineTransNo,
            h.OrderH_intNumPrintItems = o.Order_intNumPrintItems,
            h.OrderH_strClientClass = o.Order_strClientClass,
            h.OrderH_strLastPromotionCode = o.Order_strLastPromotionCode,
            h.OrderH_strGroupBookingId = o.Order_strGroupBookingId,
            h.OrderH_strBookingType = o.Order_strBookingType,
            h.OrderH_strCard = COALESCE(CardNumber, ''),
            h.OrderH_strPaid = IF(COALESCE(PaidBooking, 'Y') = 'N', 'N', 'Y'),
            h.OrderH_strCancelled = 'N',
            h.OrderH_strPaymentStarting = o.Order_strPaymentStarting,
            h.OrderH_strPaymentAuthorised = o.Order_strPaymentAuthorised,
            h.OrderH_strPaymentConfirmed = o.Order_strPaymentConfirmed,
            h.OrderH_strOrderMoved = o.Order_strOrderMoved,
            h.OrderH_strOfflineProcessed = 'N',
            h.OrderH_dtmLastUpdated = NOW()
        WHERE h.OrderH_intID = vId;

        INSERT INTO tblOrderTicketHistory (OrderH_intID, OrderH_strUserId, OrderTH_intSessionId, Price_strCode,
            OrderTH_intTicketPriceInCents, OrderTH_strSeatsSelected, OrderTH_strSeatRowId, OrderTH_strSeatNum,
            OrderTH_intGridSeatRowId, OrderTH_intGridSeatNum, OrderTH_intSequence, OrderTH_intPackageGroupNo,
            OrderTH_strParentTTypeCode, OrderTH_strStatus, OrderTH_dtmSessionDateTime, Price_strDescription,
            Price_strDescriptionAlt, Price_strParentDescription, Price_strParentDescriptionAlt,
            OrderTH_strMovieName, OrderTH_strMovieNameAlt, OrderTH_strMovieID, OrderTH_strDistribName,
            OrderTH_strScreenName, OrderTH_intScreenNum, STax_strCode, OrderTH_strLoyaltyRecognitionId,
            OrderTH_strLoyaltyBalanceTypeId, OrderTH_intLoyaltyPointsCost, OrderTH_intLoyaltyRecognitionSequence,
            AreaCat_intSeq, OrderTH_strVoucherBarcode, OrderTH_strVoucherPIN, OrderTH_intVoucherRedemptionsRemaining,
            OrderTH_strSeatAllocationOn, OrderTH_strLoyaltyTicket, OrderTH_strLoyaltyReward, OrderTH_strMemberCard,
            OrderTH_intDiscountInCents, OrderTH_strDiscRptCode, OrderTH_decDiscLtyPointsCost,
            OrderTH_intBookingFeeOverride, OrderTH_intTotalTicketFeeInCents, MMC_strName,
            OrderTH_ThirdPartyMemberCardNumber, OrderTH_ThirdPartyMemberCardNumberHash, PromotionTT_intID,
            OrderTH_PromotionGroupNumber, OrderTH_strTicketTypeHOPK, OrderTH_strFilmHOPK, OrderTH_strFilmHOCode,
            CinOperator_strCode, TPriceScheme_intId, Price_strRedemption, TType_strValidateOnline)
        SELECT vId, t.Order_strUserId, t.OrderT_intSessionId, t.Price_strCode,
            t.OrderT_intTicketPriceInCents, t.OrderT_strSeatsSelected, t.OrderT_strSeatRowId, t.OrderT_strSeatNum,
            t.OrderT_intGridSeatRowId, t.OrderT_intGridSeatNum, t.OrderT_intSequence, t.OrderT_intPackageGroupNo,
            t.OrderT_strParentTTypeCode, IF(t.OrderT_strStatus IN ('D', 'BD'), 'BD', 'B'),
            t.OrderT_dtmSessionDateTime, t.Price_strDescription,
            t.Price_strDescriptionAlt, t.Price_strParentDescription, t.Price_strParentDescriptionAlt,
            t.OrderT_strMovieName, t.OrderT_strMovieNameAlt, t.OrderT_strMovieID, t.OrderT_strDistribName,
            t.OrderT_strScreenName, t.OrderT_intScreenNum, t.STax_strCode, t.OrderT_strLoyaltyRecognitionId,
            t.OrderT_strLoyaltyBalanceTypeId, t.OrderT_intLoyaltyPointsCost, t.OrderT_intLoyaltyRecognitionSequence,
            t.AreaCat_intSeq, t.OrderT_strVoucherBarcode, t.OrderT_strVoucherPIN, t.OrderT_intVoucherRedemptionsRemaining,
            t.OrderT_strSeatAllocationOn, t.OrderT_strLoyaltyTicket, t.OrderT_strLoyaltyReward, t.OrderT_strMemberCard,
            t.OrderT_intDiscountInCents, t.OrderT_strDiscRptCode, t.OrderT_decDiscLtyPointsCost,
            t.OrderT_intBookingFeeOverride, t.OrderT_intTotalTicketFeeInCents, t.MMC_strName,
            t.OrderT_ThirdPartyMemberCardNumber, t.OrderT_ThirdPartyMemberCardNumberHash, t.PromotionTT_intID,
            t.OrderT_PromotionGroupNumber, t.OrderT_strTicketTypeHOPK, t.OrderT_strFilmHOPK, t.OrderT_strFilmHOCode,
            t.CinOperator_strCode, t.TPriceScheme_intId, t.Price_strRedemption, t.TType_strValidateOnline
        FROM tblOrderTicket t WHERE t.Order_strUserId = UserId ORDER BY t.OrderT_intTicketId;

        OPEN curInv;
        invLoop: LOOP
            FETCH curInv INTO vInvId;
            IF vDone = 1 THEN LEAVE invLoop; END IF;
            INSERT INTO tblOrderInventoryHistory (OrderH_intID, OrderH_strUserId, Item_strItemId,
                Item_strItemDescription, Item_strItemDescriptionAlt, Item_strMasterItemCode, OrderIH_intPriceInCents,
                OrderIH_intQty, OrderIH_intSequence, OrderIH_intItemSequence, OrderIH_intPackageGroupNo,
                OrderIH_strParentTTypeCode, OrderIH_strStatus, STax_strCode, OrderIH_intSessionId,
                OrderIH_strDeliveryCode, OrderIH_strBackOrdered, OrderIH_strShippingCode, OrderIH_strVoucherBarcode,
                OrderIH_strPromoCode, OrderIH_strPromoRptCode, OrderIH_intDiscountInCents, OrderIH_intDiscountQty,
                OrderIH_strDiscRptCode, OrderIH_decDiscLtyPointsCost, OrderIH_intLoyaltyRecognitionId,
                OrderIH_strIsLoyaltyMembershipActivation, OrderIH_intLoyaltyRecognitionSequence,
                OrderIH_strPurchaseType, OrderIH_strGetBarcodeFromVGC, OrderIH_strItemHOPK, OrderIH_strParentItemId)
            SELECT vId, i.Order_strUserId, i.Item_strItemId,
                i.Item_strItemDescription, i.Item_strItemDescriptionAlt, i.Item_strMasterItemCode, i.OrderI_intPriceInCents,
                i.OrderI_intQty, i.OrderI_intSequence, i.OrderI_intItemSequence, i.OrderI_intPackageGroupNo,
                i.OrderI_strParentTTypeCode, IF(i.OrderI_strStatus IN ('D', 'BD'), 'BD', 'B'), i.STax_strCode,
                i.OrderI_intSessionId, i.OrderI_strDeliveryCode, i.OrderI_strBackOrdered, i.OrderI_strShippingCode,
                i.OrderI_strVoucherBarcode, i.OrderI_strPromoCode, i.OrderI_strPromoRptCode, i.OrderI_intDiscountInCents,
                i.OrderI_intDiscountQty, i.OrderI_strDiscRptCode, i.OrderI_decDiscLtyPointsCost,
                i.OrderI_intLoyaltyRecognitionId, i.OrderI_strIsLoyaltyMembershipActivation,
                i.OrderI_intLoyaltyRecognitionSequence, i.OrderI_strPurchaseType, i.OrderI_strGetBarcodeFromVGC,
                i.OrderI_strItemHOPK, i.OrderI_strParentItemId
            FROM tblOrderInventory i WHERE i.OrderI_intInventoryId = vInvId;
            SET vNewInvId = LAST_INSERT_ID();
            INSERT INTO tblOrderInvPackageChildHistory (OrderH_intID, OrderIH_intInventoryId, Item_strItemId,
                OrderIPCH_intPriceInCents, OrderIPCH_intQty, OrderIPCH_strParentAlternateItemId)
            SELECT vId, vNewInvId, c.Item_strItemId, c.OrderIPC_intPriceInCents, c.OrderIPC_intQty,
                c.OrderIPC_strParentAlternateItemId
            FROM tblOrderInvPackageChild c WHERE c.OrderI_intInventoryId = vInvId ORDER BY c.OrderIPC_intId;
        END LOOP;
        CLOSE curInv;

        INSERT INTO tblOrderDeliveryHistory (OrderH_intID, OrderH_strUserId, OrderDH_strDeliveryCode,
            OrderDH_strDeliveryMethod, OrderDH_strDeliveryComments, OrderDH_strGiftMessage, OrderDH_strIsGiftWrapped,
            OrderDH_strBillingName, OrderDH_strBillingCompanyName, OrderDH_strBillingAddress1, OrderDH_strBillingAddress2,
            OrderDH_strBillingAddress3, OrderDH_strBillingAddress4, OrderDH_strBillingTown, OrderDH_strBillingCountry,
            OrderDH_strBillingPostcode, OrderDH_strBillingPhoneNumber, OrderDH_strBillingEmail, OrderDH_strDeliveryName,
            OrderDH_strDeliveryCompanyName, OrderDH_strDeliveryAddress1, OrderDH_strDeliveryAddress2,
            OrderDH_strDeliveryAddress3, OrderDH_strDeliveryAddress4, OrderDH_strDeliveryTown, OrderDH_strDeliveryCountry,
            OrderDH_strDeliveryPostcode, OrderDH_strDeliveryPhoneNumber, OrderDH_strDeliveryEmail)
        SELECT vId, d.Order_strUserId, d.OrderD_strDeliveryCode,
            d.OrderD_strDeliveryMethod, d.OrderD_strDeliveryComments, d.OrderD_strGiftMessage, d.OrderD_strIsGiftWrapped,
            d.OrderD_strBillingName, d.OrderD_strBillingCompanyName, d.OrderD_strBillingAddress1, d.OrderD_strBillingAddress2,
            d.OrderD_strBillingAddress3, d.OrderD_strBillingAddress4, d.OrderD_strBillingTown, d.OrderD_strBillingCountry,
            d.OrderD_strBillingPostcode, d.OrderD_strBillingPhoneNumber, d.OrderD_strBillingEmail, d.OrderD_strDeliveryName,
            d.OrderD_strDeliveryCompanyName, d.OrderD_strDeliveryAddress1, d.OrderD_strDeliveryAddress2,
            d.OrderD_strDeliveryAddress3, d.OrderD_strDeliveryAddress4, d.OrderD_strDeliveryTown, d.OrderD_strDeliveryCountry,
            d.OrderD_strDeliveryPostcode, d.OrderD_strDeliveryPhoneNumber, d.OrderD_strDeliveryEmail
        FROM tblOrderDelivery d WHERE d.Order_strUserId = UserId ORDER BY d.OrderD_intDeliveryId;

        -- Payment lines of the order; an order paid without payment lines gets one line of the
        -- order's value with the (masked) card number that the caller passes.
        INSERT INTO tblOrderPaymentHistory (OrderH_intID, OrderH_strUserId, OrderP_intPaymentID, PayType_strType,
            OrderPH_strWSCode, OrderPH_intAmount, OrderPH_intBilledAmount, OrderPH_intRemainingBalance,
            OrderPH_dtmProcessed, OrderPH_strStatus, OrderPH_strPaymentStatus, OrderPH_strNameOnCard, OrderPH_strCard,
            OrderPH_strCardType, OrderPH_strExpiryMonth, OrderPH_strExpiryYear, OrderPH_strCardIssueNum,
            OrderPH_strCardValidMonth, OrderPH_strCardValidYear, OrderPH_strSecureStoreId, OrderPH_strTenderCategory,
            OrderPH_strUseAsBookingRef, OrderPH_intPaymentSequence, OrderPH_intVoidSequence, OrderPH_strErrorCode,
            OrderPH_strErrorDescription, OrderPH_strTransactionRef)
        SELECT vId, p.Order_strUserId, p.OrderP_intPaymentID, p.PayType_strType,
            o.Order_strClientId, p.OrderP_intAmount, COALESCE(p.OrderP_intBilledAmount, p.OrderP_intAmount),
            p.OrderP_intRemainingBalance, p.OrderP_dtmProcessed, p.OrderP_strStatus, p.OrderP_strPaymentStatus,
            COALESCE(p.OrderP_strNameOnCard, ''), COALESCE(NULLIF(p.OrderP_strCard, ''), CardNumber, ''),
            COALESCE(p.OrderP_strCardType, ''), COALESCE(p.OrderP_strExpiryMonth, ''), COALESCE(p.OrderP_strExpiryYear, ''),
            p.OrderP_strCardIssueNum, p.OrderP_strCardValidMonth, p.OrderP_strCardValidYear, p.OrderP_strSecureStoreId,
            COALESCE(p.OrderP_strTenderCategory, ''), p.OrderP_strUseAsBookingRef, p.OrderP_intPaymentSequence,
            p.OrderP_intVoidSequence, p.OrderP_strErrorCode, p.OrderP_strErrorDescription,
            COALESCE(p.OrderP_strTransactionRef, '')
        FROM tblOrderPayment p JOIN tblOrder o ON o.Order_strUserId = p.Order_strUserId
        WHERE p.Order_strUserId = UserId ORDER BY p.OrderP_intPaymentID;

        IF NOT EXISTS (SELECT 1 FROM tblOrderPaymentHistory x WHERE x.OrderH_intID = vId) THEN
            INSERT INTO tblOrderPaymentHistory (OrderH_intID, OrderH_strUserId, OrderPH_strWSCode, OrderPH_intAmount,
                OrderPH_intBilledAmount, OrderPH_dtmProcessed, OrderPH_strStatus, OrderPH_strNameOnCard, OrderPH_strCard)
            SELECT vId, o.Order_strUserId, o.Order_strClientId, o.Order_intOrderValueinCents,
                o.Order_intOrderValueinCents, NOW(), IF(COALESCE(PaidBooking, 'Y') = 'N', 'U', 'S'),
                TRIM(CONCAT(COALESCE(o.Order_strFirstName, ''), ' ', COALESCE(o.Order_strLastName, ''))),
                COALESCE(CardNumber, '')
            FROM tblOrder o
            WHERE o.Order_strUserId = UserId AND o.Order_intOrderValueinCents > 0 AND COALESCE(CardNumber, '') <> '';
        END IF;

        UPDATE tblOrder o SET o.Order_intOrderHistoryId = vId WHERE o.Order_strUserId = UserId;
        SET ReturnID = vId;
    END IF;
END$$

-- Sets the payment flags of the user's working order.
DROP PROCEDURE IF EXISTS spSetPaymentStatus$$
CREATE PROCEDURE spSetPaymentStatus(IN UserId VARCHAR(64), IN Order_strPaymentStarting VARCHAR(1),
    IN Order_strPaymentAuthorised VARCHAR(1), IN Order_strOrderMoved VARCHAR(1),
    IN Order_strPaymentConfirmed VARCHAR(1))
BEGIN
    UPDATE tblOrder o SET
        o.Order_strPaymentStarting = COALESCE(Order_strPaymentStarting, o.Order_strPaymentStarting),
        o.Order_strPaymentAuthorised = COALESCE(Order_strPaymentAuthorised, o.Order_strPaymentAuthorised),
        o.Order_strOrderMoved = COALESCE(Order_strOrderMoved, o.Order_strOrderMoved),
        o.Order_strPaymentConfirmed = COALESCE(Order_strPaymentConfirmed, o.Order_strPaymentConfirmed),
        o.Order_dtmLastUpdated = NOW()
    WHERE o.Order_strUserId = UserId;
END$$

-- Sets the payment flags (and an error text) of a history row (Order.Cancellation.vb, OfflineTask.vb).
DROP PROCEDURE IF EXISTS spSetPaymentStatusHistory$$
CREATE PROCEDURE spSetPaymentStatusHistory(IN OrderH_intID INT, IN Order_strPaymentStarting VARCHAR(1),
    IN Order_strPaymentAuthorised VARCHAR(1), IN Order_strOrderMoved VARCHAR(1),
    IN Order_strPaymentConfirmed VARCHAR(1), IN OrderH_strError VARCHAR(2000))
BEGIN
    UPDATE tblOrderHistory h SET
        h.OrderH_strPaymentStarting = COALESCE(Order_strPaymentStarting, h.OrderH_strPaymentStarting),
        h.OrderH_strPaymentAuthorised = COALESCE(Order_strPaymentAuthorised, h.OrderH_strPaymentAuthorised),
        h.OrderH_strOrderMoved = COALESCE(Order_strOrderMoved, h.OrderH_strOrderMoved),
        h.OrderH_strPaymentConfirmed = COALESCE(Order_strPaymentConfirmed, h.OrderH_strPaymentConfirmed),
        h.OrderH_strError = COALESCE(NULLIF(OrderH_strError, ''), h.OrderH_strError),
        h.OrderH_dtmLastUpdated = NOW()
    WHERE h.OrderH_intID = OrderH_intID;
END$$

-- Sets the status of one payment line (and of its copy in the history).
DROP PROCEDURE IF EXISTS spUpdatePayment$$
CREATE PROCEDURE spUpdatePayment(IN OrderP_intPaymentID INT, IN OrderP_strStatus VARCHAR(4))
BEGIN
    UPDATE tblOrderPaymentHistory ph SET ph.OrderPH_strStatus = OrderP_strStatus
    WHERE ph.OrderP_intPaymentID = OrderP_intPaymentID;
    UPDATE tblOrderPayment p SET p.OrderP_strStatus = COALESCE(OrderP_strStatus, p.OrderP_strStatus)
    WHERE p.OrderP_intPaymentID = OrderP_intPaymentID;
END$$

-- Offline upload: puts the numbers the cinema gave into the history row; returns 0.
DROP PROCEDURE IF EXISTS spUpdateOrderHistoryUpload$$
CREATE PROCEDURE spUpdateOrderHistoryUpload(IN OrderH_intID INT, IN OrderH_intCalrevelTransNumber INT,
    IN OrderH_intCalrevelBookingNumber INT, IN OrderH_strBookingRef VARCHAR(64), IN UserId VARCHAR(64),
    OUT RETURN_VALUE INT)
BEGIN
    UPDATE tblOrderHistory h SET
        h.OrderH_intCalrevelTransNumber = COALESCE(OrderH_intCalrevelTransNumber, h.OrderH_intCalrevelTransNumber),
        h.OrderH_intCalrevelBookingNumber = COALESCE(OrderH_intCalrevelBookingNumber, h.OrderH_intCalrevelBookingNumber),
        h.OrderH_strBookingRef = COALESCE(OrderH_strBookingRef, h.OrderH_strBookingRef),
        h.OrderH_strTransIdTemp = '',
        h.OrderH_dtmLastUpdated = NOW()
    WHERE h.OrderH_intID = OrderH_intID;
    SET RETURN_VALUE = IF(ROW_COUNT() >= 0 AND EXISTS (SELECT 1 FROM tblOrderHistory x WHERE x.OrderH_intID = OrderH_intID), 0, 1);
END$$

DROP PROCEDURE IF EXISTS spSetOrderHistoryPrintItems$$
CREATE PROCEDURE spSetOrderHistoryPrintItems(IN OrderH_intID INT, IN OrderH_intNumPrintItems INT, OUT RETURN_VALUE INT)
BEGIN
    UPDATE tblOrderHistory h SET h.OrderH_intNumPrintItems = OrderH_intNumPrintItems WHERE h.OrderH_intID = OrderH_intID;
    SET RETURN_VALUE = 0;
END$$

DROP PROCEDURE IF EXISTS spSetOrderHistoryOfflineState$$
CREATE PROCEDURE spSetOrderHistoryOfflineState(IN OrderH_intID INT, IN OrderH_strOfflineProcessed VARCHAR(1), OUT RETURN_VALUE INT)
BEGIN
    UPDATE tblOrderHistory h SET h.OrderH_strOfflineProcessed = COALESCE(OrderH_strOfflineProcessed, 'N'),
        h.OrderH_dtmLastUpdated = NOW()
    WHERE h.OrderH_intID = OrderH_intID;
    SET RETURN_VALUE = 0;
END$$

-- =============================================================================================
-- Extra order data: the loyalty member validated for the order, browser session, expiry
-- =============================================================================================

DROP PROCEDURE IF EXISTS spSaveOrderExData$$
CREATE PROCEDURE spSaveOrderExData(IN UserId VARCHAR(64), IN OrderEx_strMsg LONGTEXT,
    IN ConfirmUserSelection VARCHAR(1), IN BrowserSession VARCHAR(255), IN OrderEx_strMbrToBeActivated LONGTEXT,
    IN OrderEx_strMemberValidatedByPassword VARCHAR(1))
BEGIN
    INSERT INTO tblOrderExData (Order_strUserId, OrderEx_strMsg, OrderEx_strConfirmUserSelection,
        OrderEx_strBrowserSession, OrderEx_strMbrToBeActivated, OrderEx_strMemberValidatedByPassword,
        OrderEx_dtmDateTime)
    VALUES (UserId, COALESCE(OrderEx_strMsg, ''), COALESCE(ConfirmUserSelection, 'N'), BrowserSession,
        COALESCE(OrderEx_strMbrToBeActivated, ''), COALESCE(OrderEx_strMemberValidatedByPassword, 'N'), NOW())
    ON DUPLICATE KEY UPDATE
        OrderEx_strMsg = VALUES(OrderEx_strMsg),
        OrderEx_strConfirmUserSelection = VALUES(OrderEx_strConfirmUserSelection),
        OrderEx_strBrowserSession = VALUES(OrderEx_strBrowserSession),
        OrderEx_strMbrToBeActivated = VALUES(OrderEx_strMbrToBeActivated),
        OrderEx_strMemberValidatedByPassword = VALUES(OrderEx_strMemberValidatedByPassword),
        OrderEx_dtmDateTime = VALUES(OrderEx_dtmDateTime);
END$$

DROP PROCEDURE IF EXISTS spGetOrderExData$$
CREATE PROCEDURE spGetOrderExData(IN UserId VARCHAR(64))
BEGIN
    SELECT x.* FROM tblOrderExData x WHERE x.Order_strUserId = UserId;
END$$

DROP PROCEDURE IF EXISTS spDeleteOrderExData$$
CREATE PROCEDURE spDeleteOrderExData(IN UserId VARCHAR(64))
BEGIN
    DELETE x FROM tblOrderExData x WHERE x.Order_strUserId = UserId;
END$$

-- Keeps the loyalty login of a browser session alive: moves its time forward while it has not
-- expired (LoyaltyStandardTimeout seconds) and the browser session is the one stored.
DROP PROCEDURE IF EXISTS spRefreshOrderExData$$
CREATE PROCEDURE spRefreshOrderExData(IN UserID VARCHAR(64), IN BrowserSession VARCHAR(255),
    IN LoyaltyStandardTimeout INT, IN LoyaltyTicketTimeout INT)
BEGIN
    UPDATE tblOrderExData x SET x.OrderEx_dtmDateTime = NOW()
    WHERE x.Order_strUserId = UserID
      AND COALESCE(TRIM(x.OrderEx_strBrowserSession), '') = COALESCE(TRIM(BrowserSession), '')
      AND (COALESCE(LoyaltyStandardTimeout, 0) <= 0
           OR x.OrderEx_dtmDateTime >= NOW() - INTERVAL LoyaltyStandardTimeout SECOND);
END$$

-- The member's selection is confirmed (the caller needs exactly one row).
DROP PROCEDURE IF EXISTS spConfirmLoyaltyMember$$
CREATE PROCEDURE spConfirmLoyaltyMember(IN UserId VARCHAR(64))
BEGIN
    UPDATE tblOrderExData x SET x.OrderEx_strConfirmUserSelection = 'Y', x.OrderEx_dtmDateTime = NOW()
    WHERE x.Order_strUserId = UserId;
END$$

-- =============================================================================================
-- Payment lines, web payment data, temp user ids, print streams
-- =============================================================================================

-- Adds a payment line before payment; returns its id.
DROP PROCEDURE IF EXISTS spAddPaymentLine$$
CREATE PROCEDURE spAddPaymentLine(
    IN Order_strUserId            VARCHAR(64),
    IN PayType_strType            VARCHAR(20),
    IN OrderP_intAmount           INT,
    IN OrderP_dtmProcessed        DATETIME,
    IN OrderP_strStatus           VARCHAR(4),
    IN OrderP_strNameOnCard       VARCHAR(100),
    IN OrderP_strExpiryMonth      VARCHAR(4),
    IN OrderP_strExpiryYear       VARCHAR(4),
    IN OrderP_strCardIssueNum     VARCHAR(10),
    IN OrderP_strCardValidMonth   VARCHAR(4),
    IN OrderP_strCardValidYear    VARCHAR(4),
    IN OrderP_strCardType         VARCHAR(50),
    IN OrderP_strSecureStoreId    VARCHAR(100),
    IN OrderP_strTenderCategory   VARCHAR(50),
    IN OrderP_strUseAsBookingRef  VARCHAR(1),
    IN OrderP_intPaymentSequence  INT,
    OUT RETURN_VALUE              INT)
BEGIN
    INSERT INTO tblOrderPayment (Order_strUserId, PayType_strType, OrderP_intAmount, OrderP_dtmProcessed,
        OrderP_strStatus, OrderP_strNameOnCard, OrderP_strExpiryMonth, OrderP_strExpiryYear, OrderP_strCardIssueNum,
        OrderP_strCardValidMonth, OrderP_strCardValidYear, OrderP_strCardType, OrderP_strSecureStoreId,
        OrderP_strTenderCategory, OrderP_strUseAsBookingRef, OrderP_intPaymentSequence)
    VALUES (Order_strUserId, PayType_strType, COALESCE(OrderP_intAmount, 0), COALESCE(OrderP_dtmProcessed, NOW()),
        COALESCE(OrderP_strStatus, 'U'), OrderP_strNameOnCard, OrderP_strExpiryMonth, OrderP_strExpiryYear,
        OrderP_strCardIssueNum, OrderP_strCardValidMonth, OrderP_strCardValidYear, OrderP_strCardType,
        OrderP_strSecureStoreId, OrderP_strTenderCategory, OrderP_strUseAsBookingRef, OrderP_intPaymentSequence);
    SET RETURN_VALUE = LAST_INSERT_ID();
END$$

-- Records the result of a payment line.
DROP PROCEDURE IF EXISTS spUpdatePaymentLine$$
CREATE PROCEDURE spUpdatePaymentLine(
    IN Order_strUserId             VARCHAR(64),
    IN OrderP_intPaymentID         INT,
    IN OrderP_strPaymentStatus     VARCHAR(20),
    IN OrderP_strCard              VARCHAR(50),
    IN OrderP_intBilledAmount      INT,
    IN OrderP_intRemainingBalance  INT,
    IN OrderP_strErrorCode         VARCHAR(50),
    IN OrderP_strErrorDescription  VARCHAR(1000),
    IN OrderP_strTransactionRef    VARCHAR(100),
    IN OrderP_intVoidSequence      INT)
BEGIN
    UPDATE tblOrderPayment p SET
        p.OrderP_strPaymentStatus = OrderP_strPaymentStatus,
        p.OrderP_strCard = COALESCE(NULLIF(OrderP_strCard, ''), p.OrderP_strCard),
        p.OrderP_intBilledAmount = OrderP_intBilledAmount,
        p.OrderP_intRemainingBalance = OrderP_intRemainingBalance,
        p.OrderP_strErrorCode = OrderP_strErrorCode,
        p.OrderP_strErrorDescription = OrderP_strErrorDescription,
        p.OrderP_strTransactionRef = OrderP_strTransactionRef,
        p.OrderP_intVoidSequence = OrderP_intVoidSequence,
        p.OrderP_dtmProcessed = NOW()
    WHERE p.OrderP_intPaymentID = OrderP_intPaymentID AND p.Order_strUserId = Order_strUserId;
END$$

DROP PROCEDURE IF EXISTS spGetCurrentUserPaymentLines$$
CREATE PROCEDURE spGetCurrentUserPaymentLines(IN Order_strUserId VARCHAR(64))
BEGIN
    SELECT p.* FROM tblOrderPayment p WHERE p.Order_strUserId = Order_strUserId ORDER BY p.OrderP_intPaymentID;
END$$

-- Moves a payment line that the order no longer holds out of the order's lines.
DROP PROCEDURE IF EXISTS spMovePaymentLines$$
CREATE PROCEDURE spMovePaymentLines(IN OrderP_intPaymentID INT)
BEGIN
    INSERT INTO tblOrderPaymentExpired (OrderP_intPaymentID, Order_strUserId, PayType_strType, OrderP_intAmount,
        OrderP_dtmProcessed, OrderP_strStatus, OrderP_strPaymentStatus, OrderP_strNameOnCard, OrderP_strCard,
        OrderP_strCardType, OrderP_strExpiryMonth, OrderP_strExpiryYear, OrderP_strCardIssueNum,
        OrderP_strCardValidMonth, OrderP_strCardValidYear, OrderP_strSecureStoreId, OrderP_strTenderCategory,
        OrderP_strUseAsBookingRef, OrderP_intPaymentSequence, OrderP_intVoidSequence, OrderP_intBilledAmount,
        OrderP_intRemainingBalance, OrderP_strErrorCode, OrderP_strErrorDescription, OrderP_strTransactionRef)
    SELECT p.OrderP_intPaymentID, p.Order_strUserId, p.PayType_strType, p.OrderP_intAmount,
        p.OrderP_dtmProcessed, p.OrderP_strStatus, p.OrderP_strPaymentStatus, p.OrderP_strNameOnCard, p.OrderP_strCard,
        p.OrderP_strCardType, p.OrderP_strExpiryMonth, p.OrderP_strExpiryYear, p.OrderP_strCardIssueNum,
        p.OrderP_strCardValidMonth, p.OrderP_strCardValidYear, p.OrderP_strSecureStoreId, p.OrderP_strTenderCategory,
        p.OrderP_strUseAsBookingRef, p.OrderP_intPaymentSequence, p.OrderP_intVoidSequence, p.OrderP_intBilledAmount,
        p.OrderP_intRemainingBalance, p.OrderP_strErrorCode, p.OrderP_strErrorDescription, p.OrderP_strTransactionRef
    FROM tblOrderPayment p WHERE p.OrderP_intPaymentID = OrderP_intPaymentID;
    DELETE p FROM tblOrderPayment p WHERE p.OrderP_intPaymentID = OrderP_intPaymentID;
END$$

-- Deletes the payment lines of a payment that did not reach the bank.
DROP PROCEDURE IF EXISTS spDeleteTempPayments$$
CREATE PROCEDURE spDeleteTempPayments(IN Order_strUserId VARCHAR(64))
BEGIN
    DELETE p FROM tblOrderPayment p WHERE p.Order_strUserId = Order_strUserId;
END$$

-- The cinema's payment types (its own, else those of all cinemas '-') in the order of payment
-- (Mode 1) or of voiding (Mode 2).
DROP PROCEDURE IF EXISTS spGetPaymentSequence$$
CREATE PROCEDURE spGetPaymentSequence(IN Cinema_strID VARCHAR(10), IN Mode VARCHAR(10))
BEGIN
    SELECT w.Cinema_strID, w.WebPay_strCardType, w.WebPay_strDescription, w.WebPay_strBankService,
           w.WebPay_strTenderCategory, w.WebPay_strContinueOnFail, w.WebPay_intPaymentSequence,
           w.WebPay_intVoidSequence
    FROM tblWebPaymentConfig w
    WHERE w.WebPay_strStatus = 'A'
      AND (w.Cinema_strID = Cinema_strID
           OR (w.Cinema_strID = '-' AND NOT EXISTS (SELECT 1 FROM tblWebPaymentConfig w2
               WHERE w2.Cinema_strID = Cinema_strID AND w2.WebPay_strCardType = w.WebPay_strCardType)))
    ORDER BY CASE WHEN Mode IN ('2', 'Void') THEN w.WebPay_intVoidSequence ELSE w.WebPay_intPaymentSequence END,
             w.WebPay_strCardType;
END$$

-- Web payment gateway data of the order: one row per user, a new attempt counts up.
DROP PROCEDURE IF EXISTS spSaveOrderWebPaymentData$$
CREATE PROCEDURE spSaveOrderWebPaymentData(
    IN OrderWP_strUserId           VARCHAR(64),
    IN OrderWP_strCardType         VARCHAR(50),
    IN OrderWP_strBankService      VARCHAR(100),
    IN OrderWP_strWSCode           VARCHAR(50),
    IN OrderWP_strEmail            VARCHAR(255),
    IN OrderWP_strPhone            VARCHAR(50),
    IN OrderWP_strCustName         VARCHAR(255),
    IN OrderWP_strCardNumber       VARCHAR(50),
    IN OrderWP_strCardExpiryMonth  VARCHAR(4),
    IN OrderWP_strCardExpiryYear   VARCHAR(4),
    IN OrderWP_strZipCode          VARCHAR(20),
    IN OrderWP_strMobileMake       VARCHAR(100),
    IN OrderWP_strMobileModel      VARCHAR(100),
    IN OrderWP_strSMSChecked       VARCHAR(1),
    IN OrderWP_strLoyaltyCardNumber VARCHAR(100),
    IN OrderWP_strLanguage         VARCHAR(20),
    IN OrderWP_strGatewayAuthID    VARCHAR(100),
    IN OrderWP_strCalrevelTransRef VARCHAR(100),
    IN OrderWP_strCardValidMonth   VARCHAR(4),
    IN OrderWP_strCardValidYear    VARCHAR(4),
    IN OrderWP_strCardIssueNum     VARCHAR(10),
    IN OrderWP_strCardCVC          VARCHAR(10),
    IN OrderWP_intAttemptNumber    INT,
    IN OrderWP_strToken            VARCHAR(255))
BEGIN
    INSERT INTO tblOrderWebPayment (OrderWP_strUserId, OrderWP_strCardType, OrderWP_strBankService, OrderWP_strWSCode,
        OrderWP_strEmail, OrderWP_strPhone, OrderWP_strCustName, OrderWP_strCardNumber, OrderWP_strCardExpiryMonth,
        OrderWP_strCardExpiryYear, OrderWP_strZipCode, OrderWP_strMobileMake, OrderWP_strMobileModel,
        OrderWP_strSMSChecked, OrderWP_strLoyaltyCardNumber, OrderWP_strLanguage, OrderWP_strGatewayAuthID,
        OrderWP_strCalrevelTransRef, OrderWP_strCardValidMonth, OrderWP_strCardValidYear, OrderWP_strCardIssueNum,
        OrderWP_strCardCVC, OrderWP_intAttemptNumber, OrderWP_strToken, OrderWP_strErrorMessage,
        OrderWP_strErrorMessageAlt, OrderWP_dtmCreated, OrderWP_dtmLastUpdated)
    VALUES (OrderWP_strUserId, OrderWP_strCardType, OrderWP_strBankService, OrderWP_strWSCode,
        OrderWP_strEmail, OrderWP_strPhone, OrderWP_strCustName, OrderWP_strCardNumber, OrderWP_strCardExpiryMonth,
        OrderWP_strCardExpiryYear, OrderWP_strZipCode, OrderWP_strMobileMake, OrderWP_strMobileModel,
        OrderWP_strSMSChecked, OrderWP_strLoyaltyCardNumber, OrderWP_strLanguage, OrderWP_strGatewayAuthID,
        OrderWP_strCalrevelTransRef, OrderWP_strCardValidMonth, OrderWP_strCardValidYear, OrderWP_strCardIssueNum,
        OrderWP_strCardCVC, COALESCE(OrderWP_intAttemptNumber, 0), OrderWP_strToken, NULL, NULL, NOW(), NOW())
    ON DUPLICATE KEY UPDATE
        OrderWP_strCardType = VALUES(OrderWP_strCardType),
        OrderWP_strBankService = VALUES(OrderWP_strBankService),
        OrderWP_strWSCode = VALUES(OrderWP_strWSCode),
        OrderWP_strEmail = VALUES(OrderWP_strEmail),
        OrderWP_strPhone = VALUES(OrderWP_strPhone),
        OrderWP_strCustName = VALUES(OrderWP_strCustName),
        OrderWP_strCardNumber = VALUES(OrderWP_strCardNumber),
        OrderWP_strCardExpiryMonth = VALUES(OrderWP_strCardExpiryMonth),
        OrderWP_strCardExpiryYear = VALUES(OrderWP_strCardExpiryYear),
        OrderWP_strZipCode = VALUES(OrderWP_strZipCode),
        OrderWP_strMobileMake = VALUES(OrderWP_strMobileMake),
        OrderWP_strMobileModel = VALUES(OrderWP_strMobileModel),
        OrderWP_strSMSChecked = VALUES(OrderWP_strSMSChecked),
        OrderWP_strLoyaltyCardNumber = VALUES(OrderWP_strLoyaltyCardNumber),
        OrderWP_strLanguage = VALUES(OrderWP_strLanguage),
        OrderWP_strGatewayAuthID = VALUES(OrderWP_strGatewayAuthID),
        OrderWP_strCalrevelTransRef = VALUES(OrderWP_strCalrevelTransRef),
        OrderWP_strCardValidMonth = VALUES(OrderWP_strCardValidMonth),
        OrderWP_strCardValidYear = VALUES(OrderWP_strCardValidYear),
        OrderWP_strCardIssueNum = VALUES(OrderWP_strCardIssueNum),
        OrderWP_strCardCVC = VALUES(OrderWP_strCardCVC),
        OrderWP_intAttemptNumber = OrderWP_intAttemptNumber + VALUES(OrderWP_intAttemptNumber),
        OrderWP_strToken = VALUES(OrderWP_strToken),
        OrderWP_strErrorMessage = NULL,
        OrderWP_strErrorMessageAlt = NULL,
        OrderWP_dtmLastUpdated = NOW();
END$$

DROP PROCEDURE IF EXISTS spGetOrderWebPaymentData$$
CREATE PROCEDURE spGetOrderWebPaymentData(IN OrderWP_strUserId VARCHAR(64))
BEGIN
    SELECT w.* FROM tblOrderWebPayment w WHERE w.OrderWP_strUserId = OrderWP_strUserId;
END$$

-- Card data that the gateway returns; a value left out keeps the stored one.
DROP PROCEDURE IF EXISTS spUpdateWebPaymentCardData$$
CREATE PROCEDURE spUpdateWebPaymentCardData(
    IN UserId                      VARCHAR(64),
    IN OrderWP_strCardNumber       VARCHAR(50),
    IN OrderWP_strCardType         VARCHAR(50),
    IN OrderWP_strCardExpiryMonth  VARCHAR(4),
    IN OrderWP_strCardExpiryYear   VARCHAR(4),
    IN OrderWP_strCardValidMonth   VARCHAR(4),
    IN OrderWP_strCardValidYear    VARCHAR(4),
    IN OrderWP_strWSCode           VARCHAR(50),
    IN OrderWP_strGatewayAuthID    VARCHAR(100))
BEGIN
    UPDATE tblOrderWebPayment w SET
        w.OrderWP_strCardNumber = COALESCE(NULLIF(OrderWP_strCardNumber, ''), w.OrderWP_strCardNumber),
        w.OrderWP_strCardType = COALESCE(OrderWP_strCardType, w.OrderWP_strCardType),
        w.OrderWP_strCardExpiryMonth = COALESCE(OrderWP_strCardExpiryMonth, w.OrderWP_strCardExpiryMonth),
        w.OrderWP_strCardExpiryYear = COALESCE(OrderWP_strCardExpiryYear, w.OrderWP_strCardExpiryYear),
        w.OrderWP_strCardValidMonth = COALESCE(OrderWP_strCardValidMonth, w.OrderWP_strCardValidMonth),
        w.OrderWP_strCardValidYear = COALESCE(OrderWP_strCardValidYear, w.OrderWP_strCardValidYear),
        w.OrderWP_strWSCode = COALESCE(OrderWP_strWSCode, w.OrderWP_strWSCode),
        w.OrderWP_strGatewayAuthID = COALESCE(OrderWP_strGatewayAuthID, w.OrderWP_strGatewayAuthID),
        w.OrderWP_dtmLastUpdated = NOW()
    WHERE w.OrderWP_strUserId = UserId;
END$$

DROP PROCEDURE IF EXISTS spSetWebPaymentErrorMessage$$
CREATE PROCEDURE spSetWebPaymentErrorMessage(IN OrderWP_strUserId VARCHAR(64),
    IN OrderWP_strErrorMessage VARCHAR(1000), IN OrderWP_strErrorMessageAlt VARCHAR(1000))
BEGIN
    UPDATE tblOrderWebPayment w SET
        w.OrderWP_strErrorMessage = OrderWP_strErrorMessage,
        w.OrderWP_strErrorMessageAlt = OrderWP_strErrorMessageAlt,
        w.OrderWP_dtmLastUpdated = NOW()
    WHERE w.OrderWP_strUserId = OrderWP_strUserId;
END$$

-- A temporary user id for a gateway redirect (one per user: a new one replaces the old one).
DROP PROCEDURE IF EXISTS spSetTempUserID$$
CREATE PROCEDURE spSetTempUserID(IN Order_strUserID VARCHAR(64), IN OrderIDT_strTempUserID VARCHAR(64))
BEGIN
    DELETE x FROM tblOrderIDTemp x
    WHERE x.Order_strUserId = Order_strUserID OR x.OrderIDT_strTempUserID = OrderIDT_strTempUserID;
    INSERT INTO tblOrderIDTemp (OrderIDT_strTempUserID, Order_strUserId, OrderIDT_dtmCreated)
    VALUES (OrderIDT_strTempUserID, Order_strUserID, NOW());
END$$

-- The user id behind a temporary user id (scalar; no row when unknown).
DROP PROCEDURE IF EXISTS spGetUserIDFromTemp$$
CREATE PROCEDURE spGetUserIDFromTemp(IN OrderIDT_strTempUserID VARCHAR(64))
BEGIN
    SELECT x.Order_strUserId FROM tblOrderIDTemp x WHERE x.OrderIDT_strTempUserID = OrderIDT_strTempUserID;
END$$

DROP PROCEDURE IF EXISTS spDeleteTempUserID$$
CREATE PROCEDURE spDeleteTempUserID(IN Order_strUserID VARCHAR(64))
BEGIN
    DELETE x FROM tblOrderIDTemp x WHERE x.Order_strUserId = Order_strUserID;
END$$

-- The cinema's "all bookings unpaid" flag.
DROP PROCEDURE IF EXISTS spGetCinemaForceUnpaidFlag$$
CREATE PROCEDURE spGetCinemaForceUnpaidFlag(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT c.Cinema_strID, c.Cinema_strAllBookingsUnpaid FROM tblCinema c WHERE c.Cinema_strID = Cinema_strID;
END$$

-- Whether the cinema takes payments through the local payment module (scalar 'Y'/'N').
DROP PROCEDURE IF EXISTS spGetCinemaLocalPayProcess$$
CREATE PROCEDURE spGetCinemaLocalPayProcess(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT c.Cinema_strLocalPayProcess FROM tblCinema c WHERE c.Cinema_strID = Cinema_strID;
END$$

-- Saves a print stream of the order (one per document type: a new one replaces the old one).
DROP PROCEDURE IF EXISTS spSaveOrderPrint$$
CREATE PROCEDURE spSaveOrderPrint(
    IN Order_strUserId                 VARCHAR(64),
    IN OrderP_strPrintDocType          VARCHAR(50),
    IN OrderP_strPrintSteam            LONGTEXT,
    IN OrderP_strCinemaID              VARCHAR(10),
    IN OrderP_intCalrevelBookingNumber INT,
    IN OrderP_strCustomerEmail         VARCHAR(255),
    IN OrderP_strCustomerName          VARCHAR(255),
    IN OrderP_strCustomerAddress1      VARCHAR(255),
    IN OrderP_strCustomerAddress2      VARCHAR(255),
    IN OrderP_strCustomerZipCode       VARCHAR(20))
BEGIN
    DELETE x FROM tblOrderPrint x
    WHERE x.Order_strUserId = Order_strUserId AND x.OrderP_strPrintDocType = COALESCE(OrderP_strPrintDocType, '');
    INSERT INTO tblOrderPrint (Order_strUserId, OrderP_strPrintDocType, OrderP_strPrintSteam, OrderP_strCinemaID,
        OrderP_intCalrevelBookingNumber, OrderP_strCustomerEmail, OrderP_strCustomerName, OrderP_strCustomerAddress1,
        OrderP_strCustomerAddress2, OrderP_strCustomerZipCode)
    VALUES (Order_strUserId, COALESCE(OrderP_strPrintDocType, ''), OrderP_strPrintSteam, OrderP_strCinemaID,
        OrderP_intCalrevelBookingNumber, OrderP_strCustomerEmail, OrderP_strCustomerName, OrderP_strCustomerAddress1,
        OrderP_strCustomerAddress2, OrderP_strCustomerZipCode);
END$$

DROP PROCEDURE IF EXISTS spDeleteOrderPrint$$
CREATE PROCEDURE spDeleteOrderPrint(IN UserId VARCHAR(64))
BEGIN
    DELETE x FROM tblOrderPrint x WHERE x.Order_strUserId = UserId;
END$$

-- Print stream of one sold concession item (Vss/ConcessionPrinting.vb).
DROP PROCEDURE IF EXISTS spSaveOrderInventoryPrintHistory$$
CREATE PROCEDURE spSaveOrderInventoryPrintHistory(IN OrderIH_intItemSequence INT, IN Item_strItemId VARCHAR(20),
    IN OrderIPH_strPrintDocType VARCHAR(50), IN OrderIPH_strPrintStream LONGTEXT, IN OrderH_strUserId VARCHAR(64),
    IN OrderH_intId INT)
BEGIN
    INSERT INTO tblOrderInventoryPrintHistory (OrderH_intID, OrderH_strUserId, OrderIH_intItemSequence, Item_strItemId,
        OrderIPH_strPrintDocType, OrderIPH_strPrintStream)
    VALUES (OrderH_intId, TRIM(OrderH_strUserId), OrderIH_intItemSequence, Item_strItemId, OrderIPH_strPrintDocType,
        OrderIPH_strPrintStream);
END$$

-- =============================================================================================
-- The rest: reload a booking from history, group bookings, offline state, cancelling queue,
-- refund history, loyalty points discounts
-- =============================================================================================

-- Rebuilds a user's working order from a history row (Order.BookingEdit.vb RehydrateOrderFromHistory): the
-- user's current order is replaced; the order remembers the history row it came from.
DROP PROCEDURE IF EXISTS spReloadOrder$$
CREATE PROCEDURE spReloadOrder(IN OrderHistoryID INT, IN UserID VARCHAR(64), IN IsOfflineUpload INT)
BEGIN
    DECLARE vDone INT DEFAULT 0;
    DECLARE vHistInvId INT;
    DECLARE vNewInvId INT;
    DECLARE curInv CURSOR FOR
        SELECT ih.OrderIH_intInventoryId FROM tblOrderInventoryHistory ih
        WHERE ih.OrderH_intID = OrderHistoryID ORDER BY ih.OrderIH_intInventoryId;
    DECLARE CONTINUE HANDLER FOR NOT FOUND SET vDone = 1;

    CALL spDeleteOrder(UserID);

    INSERT INTO tblOrder (Order_strUserId, Order_strCustomerId, Order_strClientId, Order_strCinemaId,
        Order_strTransIdTemp, Order_strBookingRef, Order_intOrderValueinCents, Order_intTicketValueinCents,
        Order_intConcValueinCents, Order_intBFeeValueinCents, Order_intFreightValueinCents,
        Order_intTicketFeeValueInCents, Order_intBookingFeeOverride, Order_intCalrevelBookingNumber,
        Order_strCalrevelBookingId, Order_intCalrevelTransNumber, Order_strFirstName, Order_strLastName,
        Order_strCustomMemberCode, Order_strEmail, Order_strPhone, Order_strPhone2, Order_strAddress1,
        Order_strAddress2, Order_strZipCode, Order_strPickupName, Order_strPickupComments,
        Order_intLtyTotalPointsTickets, Order_intLtyTotalPointsConcessions, Order_intLtyTotalPointsBookingFees,
        Order_intOfflineTransNo, Order_intNumPrintItems, Order_strClientClass, Order_strLastPromotionCode,
        Order_intCurrentSessionId, Order_strGroupBookingId, Order_strBookingType, Order_strExistingBooking,
        Order_strBookingEdit, Order_intOrderHistoryId, Order_strPaymentStarting, Order_strPaymentAuthorised,
        Order_strPaymentConfirmed, Order_strOrderMoved, Order_dtmInitiated, Order_dtmLastUpdated)
    SELECT UserID, h.OrderH_strCustomerId, h.OrderH_strClientId, h.OrderH_strCinemaId,
        '', h.OrderH_strBookingRef, h.OrderH_intOrderValueinCents, h.OrderH_intTicketValueinCents,
        h.OrderH_intConcValueinCents, h.OrderH_intBFeeValueinCents, h.OrderH_intFreightValueinCents,
        h.OrderH_intTicketFeeValueInCents, h.OrderH_intBookingFeeOverride, h.OrderH_intCalrevelBookingNumber,
        h.OrderH_strCalrevelBookingId, h.OrderH_intCalrevelTransNumber, h.OrderH_strFirstName, h.OrderH_strLastName,
        h.OrderH_strCustomMemberCode, h.OrderH_strEmail, h.OrderH_strPhone, h.OrderH_strPhone2, h.OrderH_strAddress1,
        h.OrderH_strAddress2, h.OrderH_strZipCode, h.OrderH_strPickupName, h.OrderH_strPickupComments,
        h.OrderH_intLtyTotalPointsTickets, h.OrderH_intLtyTotalPointsConcessions, h.OrderH_intLtyTotalPointsBookingFees,
        IF(COALESCE(IsOfflineUpload, 0) <> 0, h.OrderH_intOfflineTransNo, 0), h.OrderH_intNumPrintItems,
        h.OrderH_strClientClass, h.OrderH_strLastPromotionCode,
        (SELECT MAX(th.OrderTH_intSessionId) FROM tblOrderTicketHistory th WHERE th.OrderH_intID = h.OrderH_intID),
        h.OrderH_strGroupBookingId, h.OrderH_strBookingType, 'Y',
        'N', h.OrderH_intID, h.OrderH_strPaymentStarting, h.OrderH_strPaymentAuthorised,
        h.OrderH_strPaymentConfirmed, h.OrderH_strOrderMoved, h.OrderH_dtmInitiated, NOW()
    FROM tblOrderHistory h WHERE h.OrderH_intID = OrderHistoryID;

    INSERT INTO tblOrderTicket (Order_strUserId, OrderT_intSessionId, Price_strCode,
        OrderT_intTicketPriceInCents, OrderT_strSeatsSelected, OrderT_strSeatRowId, OrderT_strSeatNum,
        OrderT_intGridSeatRowId, OrderT_intGridSeatNum, OrderT_intSequence, OrderT_intPackageGroupNo,
        OrderT_strParentTTypeCode, OrderT_strStatus, OrderT_dtmSessionDateTime, Price_strDescription,
        Price_strDescriptionAlt, Price_strParentDescription, Price_strParentDescriptionAlt,
        OrderT_strMovieName, OrderT_strMovieNameAlt, OrderT_strMovieID, OrderT_strDistribName,
        OrderT_strScreenName, OrderT_intScreenNum, STax_strCode, OrderT_strLoyaltyRecognitionId,
        OrderT_strLoyaltyBalanceTypeId, OrderT_intLoyaltyPointsCost, OrderT_intLoyaltyRecognitionSequence,
        AreaCat_intSeq, OrderT_strVoucherBarcode, OrderT_strVoucherPIN, OrderT_intVoucherRedemptionsRemaining,
        OrderT_strSeatAllocationOn, OrderT_strLoyaltyTicket, OrderT_strLoyaltyReward, OrderT_strMemberCard,
        OrderT_intDiscountInCents, OrderT_strDiscRptCode, OrderT_decDiscLtyPointsCost,
        OrderT_intBookingFeeOverride, OrderT_intTotalTicketFeeInCents, MMC_strName,
        OrderT_ThirdPartyMemberCardNumber, OrderT_ThirdPartyMemberCardNumberHash, PromotionTT_intID,
        OrderT_PromotionGroupNumber, OrderT_strTicketTypeHOPK, OrderT_strFilmHOPK, OrderT_strFilmHOCode,
        CinOperator_strCode, TPriceScheme_intId, Price_strRedemption, TType_strValidateOnline)
    SELECT UserID, t.OrderTH_intSessionId, t.Price_strCode,
        t.OrderTH_intTicketPriceInCents, t.OrderTH_strSeatsSelected, t.OrderTH_strSeatRowId, t.OrderTH_strSeatNum,
        t.OrderTH_intGridSeatRowId, t.OrderTH_intGridSeatNum, t.OrderTH_intSequence, t.OrderTH_intPackageGroupNo,
        t.OrderTH_strParentTTypeCode, t.OrderTH_strStatus, t.OrderTH_dtmSessionDateTime, t.Price_strDescription,
        t.Price_strDescriptionAlt, t.Price_strParentDescription, t.Price_strParentDescriptionAlt,
        t.OrderTH_strMovieName, t.OrderTH_strMovieNameAlt, t.OrderTH_strMovieID, t.OrderTH_strDistribName,
        t.OrderTH_strScreenName, t.OrderTH_intScreenNum, t.STax_strCode, t.OrderTH_strLoyaltyRecognitionId,
        t.OrderTH_strLoyaltyBalanceTypeId, t.OrderTH_intLoyaltyPointsCost, t.OrderTH_intLoyaltyRecognitionSequence,
        t.AreaCat_intSeq, t.OrderTH_strVoucherBarcode, t.OrderTH_strVoucherPIN, t.OrderTH_intVoucherRedemptionsRemaining,
        t.OrderTH_strSeatAllocationOn, t.OrderTH_strLoyaltyTicket, t.OrderTH_strLoyaltyReward, t.OrderTH_strMemberCard,
        t.OrderTH_intDiscountInCents, t.OrderTH_strDiscRptCode, t.OrderTH_decDiscLtyPointsCost,
        t.OrderTH_intBookingFeeOverride, t.OrderTH_intTotalTicketFeeInCents, t.MMC_strName,
        t.OrderTH_ThirdPartyMemberCardNumber, t.OrderTH_ThirdPartyMemberCardNumberHash, t.PromotionTT_intID,
        t.OrderTH_PromotionGroupNumber, t.OrderTH_strTicketTypeHOPK, t.OrderTH_strFilmHOPK, t.OrderTH_strFilmHOCode,
        t.CinOperator_strCode, t.TPriceScheme_intId, t.Price_strRedemption, t.TType_strValidateOnline
    FROM tblOrderTicketHistory t WHERE t.OrderH_intID = OrderHistoryID ORDER BY t.OrderTH_intTicketId;

    OPEN curInv;
    invLoop: LOOP
        FETCH curInv INTO vHistInvId;
        IF vDone = 1 THEN LEAVE invLoop; END IF;
        INSERT INTO tblOrderInventory (Order_strUserId, Item_strItemId, Item_strItemDescription,
            Item_strItemDescriptionAlt, Item_strMasterItemCode, OrderI_intPriceInCents, OrderI_intQty,
            OrderI_intSequence, OrderI_intItemSequence, OrderI_intPackageGroupNo, OrderI_strParentTTypeCode,
            OrderI_strStatus, STax_strCode, OrderI_intSessionId, OrderI_strDeliveryCode, OrderI_strBackOrdered,
            OrderI_strShippingCode, OrderI_strVoucherBarcode, OrderI_strPromoCode, OrderI_strPromoRptCode,
            OrderI_intDiscountInCents, OrderI_intDiscountQty, OrderI_strDiscRptCode, OrderI_decDiscLtyPointsCost,
            OrderI_intLoyaltyRecognitionId, OrderI_strIsLoyaltyMembershipActivation,
            OrderI_intLoyaltyRecognitionSequence, OrderI_strPurchaseType, OrderI_strGetBarcodeFromVGC,
            OrderI_strItemHOPK, OrderI_strParentItemId)
        SELECT UserID, ih.Item_strItemId, ih.Item_strItemDescription,
            ih.Item_strItemDescriptionAlt, ih.Item_strMasterItemCode, ih.OrderIH_intPriceInCents, ih.OrderIH_intQty,
            ih.OrderIH_intSequence, ih.OrderIH_intItemSequence, ih.OrderIH_intPackageGroupNo, ih.OrderIH_strParentTTypeCode,
            ih.OrderIH_strStatus, ih.STax_strCode, ih.OrderIH_intSessionId, ih.OrderIH_strDeliveryCode,
            ih.OrderIH_strBackOrdered, ih.OrderIH_strShippingCode, ih.OrderIH_strVoucherBarcode, ih.OrderIH_strPromoCode,
            ih.OrderIH_strPromoRptCode, ih.OrderIH_intDiscountInCents, ih.OrderIH_intDiscountQty, ih.OrderIH_strDiscRptCode,
            ih.OrderIH_decDiscLtyPointsCost, ih.OrderIH_intLoyaltyRecognitionId, ih.OrderIH_strIsLoyaltyMembershipActivation,
            ih.OrderIH_intLoyaltyRecognitionSequence, ih.OrderIH_strPurchaseType, ih.OrderIH_strGetBarcodeFromVGC,
            ih.OrderIH_strItemHOPK, ih.OrderIH_strParentItemId
        FROM tblOrderInventoryHistory ih WHERE ih.OrderIH_intInventoryId = vHistInvId;
        SET vNewInvId = LAST_INSERT_ID();
        INSERT INTO tblOrderInvPackageChild (OrderI_intInventoryId, Order_strUserId, Item_strItemId,
            OrderIPC_intPriceInCents, OrderIPC_intQty, OrderIPC_strParentAlternateItemId)
        SELECT vNewInvId, UserID, c.Item_strItemId, c.OrderIPCH_intPriceInCents, c.OrderIPCH_intQty,
            c.OrderIPCH_strParentAlternateItemId
        FROM tblOrderInvPackageChildHistory c WHERE c.OrderIH_intInventoryId = vHistInvId ORDER BY c.OrderIPCH_intId;
    END LOOP;
    CLOSE curInv;

    INSERT INTO tblOrderDelivery (Order_strUserId, OrderD_strDeliveryCode, OrderD_strDeliveryMethod,
        OrderD_strDeliveryComments, OrderD_strGiftMessage, OrderD_strIsGiftWrapped, OrderD_strBillingName,
        OrderD_strBillingCompanyName, OrderD_strBillingAddress1, OrderD_strBillingAddress2, OrderD_strBillingAddress3,
        OrderD_strBillingAddress4, OrderD_strBillingTown, OrderD_strBillingCountry, OrderD_strBillingPostcode,
        OrderD_strBillingPhoneNumber, OrderD_strBillingEmail, OrderD_strDeliveryName, OrderD_strDeliveryCompanyName,
        OrderD_strDeliveryAddress1, OrderD_strDeliveryAddress2, OrderD_strDeliveryAddress3, OrderD_strDeliveryAddress4,
        OrderD_strDeliveryTown, OrderD_strDeliveryCountry, OrderD_strDeliveryPostcode, OrderD_strDeliveryPhoneNumber,
        OrderD_strDeliveryEmail)
    SELECT UserID, d.OrderDH_strDeliveryCode, d.OrderDH_strDeliveryMethod,
        d.OrderDH_strDeliveryComments, d.OrderDH_strGiftMessage, d.OrderDH_strIsGiftWrapped, d.OrderDH_strBillingName,
        d.OrderDH_strBillingCompanyName, d.OrderDH_strBillingAddress1, d.OrderDH_strBillingAddress2, d.OrderDH_strBillingAddress3,
        d.OrderDH_strBillingAddress4, d.OrderDH_strBillingTown, d.OrderDH_strBillingCountry, d.OrderDH_strBillingPostcode,
        d.OrderDH_strBillingPhoneNumber, d.OrderDH_strBillingEmail, d.OrderDH_strDeliveryName, d.OrderDH_strDeliveryCompanyName,
        d.OrderDH_strDeliveryAddress1, d.OrderDH_strDeliveryAddress2, d.OrderDH_strDeliveryAddress3, d.OrderDH_strDeliveryAddress4,
        d.OrderDH_strDeliveryTown, d.OrderDH_strDeliveryCountry, d.OrderDH_strDeliveryPostcode, d.OrderDH_strDeliveryPhoneNumber,
        d.OrderDH_strDeliveryEmail
    FROM tblOrderDeliveryHistory d WHERE d.OrderH_intID = OrderHistoryID ORDER BY d.OrderDH_intDeliveryId;
END$$

-- One ticket row per session of a booking: the frame that a group booking is rebuilt from.
DROP PROCEDURE IF EXISTS spGetGroupBookingFrame$$
CREATE PROCEDURE spGetGroupBookingFrame(IN OrderH_intID INT)
BEGIN
    SELECT t.*
    FROM tblOrderTicketHistory t
    JOIN (SELECT MIN(x.OrderTH_intTicketId) AS FirstTicketId FROM tblOrderTicketHistory x
          WHERE x.OrderH_intID = OrderH_intID GROUP BY x.OrderTH_intSessionId) f
      ON f.FirstTicketId = t.OrderTH_intTicketId
    ORDER BY t.OrderTH_intTicketId;
END$$

-- Marks a cinema offline ('X') or back online; returns 0.
DROP PROCEDURE IF EXISTS spSetCinemaOfflineState$$
CREATE PROCEDURE spSetCinemaOfflineState(IN Cinema_strID VARCHAR(10), IN IsOffline INT, OUT RETURN_VALUE INT)
BEGIN
    INSERT INTO tblCinemaOffline (Cinema_strID, Cinema_strOfflineMode, Cinema_strOfflineState, Cinema_dtmOfflineStateChanged)
    VALUES (Cinema_strID, 'ONOFF', IF(COALESCE(IsOffline, 0) <> 0, 'X', ''), NOW())
    ON DUPLICATE KEY UPDATE
        Cinema_strOfflineState = VALUES(Cinema_strOfflineState),
        Cinema_dtmOfflineStateChanged = VALUES(Cinema_dtmOfflineStateChanged);
    SET RETURN_VALUE = 0;
END$$

-- Name, address and branch code of the cinema for offline receipts.
DROP PROCEDURE IF EXISTS spGetCinemaOfflinePrintInfo$$
CREATE PROCEDURE spGetCinemaOfflinePrintInfo(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT c.Cinema_strID, c.Cinema_strName, c.Cinema_strName_2, c.Cinema_strNameShort, c.Cinema_strNameShort_2,
           c.Cinema_strAddress1, c.Cinema_strAddress2, c.Cinema_strAddress3, c.Cinema_strAddress4,
           c.Cinema_strBranchCode, co.Cinema_curOfflineBFeePerTicket
    FROM tblCinema c LEFT JOIN tblCinemaOffline co ON co.Cinema_strID = c.Cinema_strID
    WHERE c.Cinema_strID = Cinema_strID;
END$$

-- Queues an order whose cinema transaction is to be cancelled (Order.Cancellation.vb MoveOrderForCancelling,
-- called as text with positional values; the time comes as 'MM/dd/yyyy HH:mm:ss').
DROP PROCEDURE IF EXISTS spMoveOrderForCancelling$$
CREATE PROCEDURE spMoveOrderForCancelling(IN CinemaId VARCHAR(10), IN TransIdTemp VARCHAR(64),
    IN Reserved VARCHAR(64), IN PaymentStarting INT, IN PaymentAuthorised INT, IN OrderMoved INT,
    IN OrderValueinCents INT, IN LastUpdated VARCHAR(40), IN ExternalSeatingState INT,
    IN ClientId VARCHAR(32), IN UserId VARCHAR(64))
BEGIN
    INSERT INTO tblOrderCancelling (Order_strCinemaId, Order_strTransIdTemp, OrderC_strReserved,
        Order_intPaymentStarting, Order_intPaymentAuthorised, Order_intOrderMoved, Order_intOrderValueinCents,
        Order_dtmLastUpdated, Order_intExternalSeatingState, Order_strClientId, Order_strUserId)
    VALUES (COALESCE(CinemaId, ''), COALESCE(TransIdTemp, ''), NULLIF(Reserved, ''), COALESCE(PaymentStarting, 0),
        COALESCE(PaymentAuthorised, 0), COALESCE(OrderMoved, 0), COALESCE(OrderValueinCents, 0),
        fnOrdParseDate(LastUpdated), COALESCE(ExternalSeatingState, 0), COALESCE(ClientId, ''), COALESCE(UserId, ''));
END$$

-- Refund history (Services/TransactionService.RecordRefund): header returns its id, -1 on failure.
DROP PROCEDURE IF EXISTS spSaveRefundHistory$$
CREATE PROCEDURE spSaveRefundHistory(
    IN UserId                           VARCHAR(64),
    IN RefundH_intCalrevelBookingNumber INT,
    IN RefundH_strCalrevelBookingId     VARCHAR(64),
    IN RefundH_intCalrevelTransNumber   INT,
    IN RefundH_strCinemaId              VARCHAR(10),
    IN RefundH_intRefundValueinCents    INT,
    IN RefundH_BFeeRefunded             VARCHAR(1),
    IN RefundH_intBFeeValueinCents      INT,
    IN RefundH_strCardNumberOverride    VARCHAR(1),
    IN RefundH_strRefundReason          VARCHAR(255),
    IN RefundH_strRefundReasonComment   VARCHAR(1000),
    IN RefundH_strRefundCard            VARCHAR(50),
    IN RefundH_strOriginalSalesChannel  VARCHAR(50),
    OUT RETURN_VALUE                    INT)
BEGIN
    INSERT INTO tblRefundHistory (RefundH_strUserId, RefundH_intCalrevelBookingNumber, RefundH_strCalrevelBookingId,
        RefundH_intCalrevelTransNumber, RefundH_strCinemaId, RefundH_intRefundValueinCents, RefundH_BFeeRefunded,
        RefundH_intBFeeValueinCents, RefundH_strCardNumberOverride, RefundH_strRefundReason,
        RefundH_strRefundReasonComment, RefundH_strRefundCard, RefundH_strOriginalSalesChannel)
    VALUES (COALESCE(UserId, ''), COALESCE(RefundH_intCalrevelBookingNumber, 0), NULLIF(RefundH_strCalrevelBookingId, ''),
        COALESCE(RefundH_intCalrevelTransNumber, 0), COALESCE(RefundH_strCinemaId, ''),
        COALESCE(RefundH_intRefundValueinCents, 0), RefundH_BFeeRefunded, RefundH_intBFeeValueinCents,
        RefundH_strCardNumberOverride, RefundH_strRefundReason, RefundH_strRefundReasonComment, RefundH_strRefundCard,
        RefundH_strOriginalSalesChannel);
    SET RETURN_VALUE = LAST_INSERT_ID();
END$$

DROP PROCEDURE IF EXISTS spSaveRefundTicketHistory$$
CREATE PROCEDURE spSaveRefundTicketHistory(
    IN RefundH_intID                  INT,
    IN UserId                         VARCHAR(64),
    IN RefundTH_intSessionId          INT,
    IN RefundTH_dtmSessionDateTime    DATETIME,
    IN RefundTH_strMovieName          VARCHAR(255),
    IN RefundTH_intPackageGroupNo     INT,
    IN RefundTH_intTicketPriceinCents INT,
    IN Price_strCode                  VARCHAR(20),
    IN Price_strDescription           VARCHAR(100),
    IN Price_strParentDescription     VARCHAR(100),
    IN RefundTH_strIsPriorDayRefund   VARCHAR(1),
    IN RefundTH_strIsTicketCollected  VARCHAR(1),
    IN RefundTH_strDistribName        VARCHAR(100),
    OUT RETURN_VALUE                  INT)
BEGIN
    INSERT INTO tblRefundTicketHistory (RefundH_intID, RefundTH_strUserId, RefundTH_intSessionId,
        RefundTH_dtmSessionDateTime, RefundTH_strMovieName, RefundTH_intPackageGroupNo, RefundTH_intTicketPriceinCents,
        Price_strCode, Price_strDescription, Price_strParentDescription, RefundTH_strIsPriorDayRefund,
        RefundTH_strIsTicketCollected, RefundTH_strDistribName)
    VALUES (RefundH_intID, UserId, RefundTH_intSessionId, RefundTH_dtmSessionDateTime, RefundTH_strMovieName,
        COALESCE(RefundTH_intPackageGroupNo, 0), COALESCE(RefundTH_intTicketPriceinCents, 0), Price_strCode,
        Price_strDescription, Price_strParentDescription, RefundTH_strIsPriorDayRefund,
        NULLIF(RefundTH_strIsTicketCollected, ''), RefundTH_strDistribName);
    SET RETURN_VALUE = LAST_INSERT_ID();
END$$

DROP PROCEDURE IF EXISTS spSaveRefundInventoryHistory$$
CREATE PROCEDURE spSaveRefundInventoryHistory(
    IN RefundH_intID                INT,
    IN UserId                       VARCHAR(64),
    IN Item_strItemId               VARCHAR(20),
    IN RefundIH_intPackageGroupNo   INT,
    IN RefundIH_intPriceinCents     INT,
    IN RefundIH_intQty              INT,
    IN Item_strItemDescription      VARCHAR(255),
    IN RefundIH_strIsPriorDayRefund VARCHAR(1),
    OUT RETURN_VALUE                INT)
BEGIN
    INSERT INTO tblRefundInventoryHistory (RefundH_intID, RefundIH_strUserId, Item_strItemId, RefundIH_intPackageGroupNo,
        RefundIH_intPriceinCents, RefundIH_intQty, Item_strItemDescription, RefundIH_strIsPriorDayRefund)
    VALUES (RefundH_intID, UserId, Item_strItemId, COALESCE(RefundIH_intPackageGroupNo, 0),
        COALESCE(RefundIH_intPriceinCents, 0), COALESCE(RefundIH_intQty, 0), Item_strItemDescription,
        RefundIH_strIsPriorDayRefund);
    SET RETURN_VALUE = LAST_INSERT_ID();
END$$

-- Ticket discounts of a report code that apply to a session's price group (Order.LoyaltyPointsDiscount.vb loyalty
-- points discounts); DiscTicket_strLoyaltyOnly filters when given.
DROP PROCEDURE IF EXISTS spGetTicketDiscounts$$
CREATE PROCEDURE spGetTicketDiscounts(IN Cinema_strID VARCHAR(10), IN Session_strID VARCHAR(10),
    IN DiscTicket_strRptCode VARCHAR(20), IN DiscTicket_strLoyaltyOnly VARCHAR(1))
BEGIN
    SELECT d.*
    FROM tblTicketDiscount d
    LEFT JOIN tblSessions s ON s.Cinema_strID = d.Cinema_strID AND s.Session_strID = Session_strID
    WHERE d.Cinema_strID = Cinema_strID
      AND d.DiscTicket_strRptCode = DiscTicket_strRptCode
      AND (DiscTicket_strLoyaltyOnly IS NULL OR DiscTicket_strLoyaltyOnly = ''
           OR d.DiscTicket_strLoyaltyOnly = DiscTicket_strLoyaltyOnly)
      AND (d.Price_strGroup_Code IS NULL OR d.Price_strGroup_Code = s.Price_strGroup_Code)
    ORDER BY d.TType_strCode;
END$$

-- Concession discounts of a discount code (Order.LoyaltyPointsDiscount.vb loyalty points discounts).
DROP PROCEDURE IF EXISTS spGetConcessionDiscounts$$
CREATE PROCEDURE spGetConcessionDiscounts(IN Cinema_strID VARCHAR(10), IN DiscountT_strCode VARCHAR(20),
    IN DiscountT_strLoyaltyOnly VARCHAR(1))
BEGIN
    SELECT d.*
    FROM tblConcessionDiscount d
    WHERE d.Cinema_strID = Cinema_strID
      AND d.DiscountT_strCode = DiscountT_strCode
      AND (DiscountT_strLoyaltyOnly IS NULL OR DiscountT_strLoyaltyOnly = ''
           OR d.DiscountT_strLoyaltyOnly = DiscountT_strLoyaltyOnly)
    ORDER BY d.Item_strID;
END$$

DELIMITER ;
