-- 10_orders_tables.sql: the Order side tables of the project's own database (MariaDB 10.11).
-- The working order of a web user (tblOrder and its ticket, inventory, package child and delivery
-- lines, payment lines, print streams, extra loyalty data, web payment data, temp user ids), the
-- order history written on payment (tblOrderHistory and its ticket, inventory, delivery, payment and
-- print history, refund history, confirmation tracking), saved cards (tblCardWallet), offline mode
-- (tblCinemaOffline, tblOfflineSeatSold, tblOrderCancelling) and the error and trace logs.
-- Column names are those that src/ reads and passes. A column that a caller reads without a NULL
-- check is NOT NULL with a default. Loaded with `mysql calrevel < file`; a reload drops and recreates.

SET NAMES utf8mb4;
SET FOREIGN_KEY_CHECKS = 0;

-- ---------------------------------------------------------------------------------------------
-- The working order: one header row per web user (Order_strUserId is the web site's user id).
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblOrder;
CREATE TABLE tblOrder (
    Order_strUserId                     VARCHAR(64)   NOT NULL,
    Order_strCustomerId                 VARCHAR(32)   NOT NULL DEFAULT '',
    Order_strClientId                   VARCHAR(32)   NOT NULL DEFAULT '',
    Order_strCinemaId                   VARCHAR(10)   NOT NULL DEFAULT '',
    Order_strTransIdTemp                VARCHAR(64)   NOT NULL DEFAULT '',
    Order_strBookingRef                 VARCHAR(64)   NOT NULL DEFAULT '',
    Order_intOrderValueinCents          INT           NOT NULL DEFAULT 0,
    Order_intTicketValueinCents         INT           NOT NULL DEFAULT 0,
    Order_intConcValueinCents           INT           NOT NULL DEFAULT 0,
    Order_intBFeeValueinCents           INT           NOT NULL DEFAULT 0,
    Order_intFreightValueinCents        INT           NOT NULL DEFAULT 0,
    Order_intTicketFeeValueInCents      INT           NULL,
    Order_intBookingFeeOverride         INT           NULL,
    Order_intCalrevelBookingNumber      INT           NOT NULL DEFAULT 0,
    Order_strCalrevelBookingId          VARCHAR(64)   NULL,
    Order_intCalrevelTransNumber        INT           NOT NULL DEFAULT 0,
    Order_strFirstName                  VARCHAR(100)  NULL,
    Order_strLastName                   VARCHAR(100)  NULL,
    Order_strCustomMemberCode           VARCHAR(30)   NULL,
    Order_strEmail                      VARCHAR(255)  NULL,
    Order_strPhone                      VARCHAR(50)   NULL,
    Order_strPhone2                     VARCHAR(50)   NULL,
    Order_strAddress1                   VARCHAR(255)  NULL,
    Order_strAddress2                   VARCHAR(255)  NULL,
    Order_strZipCode                    VARCHAR(20)   NULL,
    Order_strPickupName                 VARCHAR(255)  NULL,
    Order_strPickupComments             VARCHAR(1000) NULL,
    Order_intLtyTotalPointsTickets      INT           NULL,
    Order_intLtyTotalPointsConcessions  INT           NULL,
    Order_intLtyTotalPointsBookingFees  INT           NULL,
    Order_intOfflineTransNo             INT           NULL,
    Order_intNumPrintItems              INT           NULL,
    Order_strClientClass                VARCHAR(50)   NULL,
    Order_strLastPromotionCode          VARCHAR(50)   NULL,
    Order_intCurrentSessionId           INT           NULL,
    Order_strGroupBookingId             VARCHAR(64)   NULL,
    Order_strBookingType                CHAR(1)       NULL,
    Order_strExistingBooking            CHAR(1)       NOT NULL DEFAULT 'N',
    Order_strBookingEdit                CHAR(1)       NOT NULL DEFAULT 'N',
    Order_intOrderHistoryId             INT           NULL,
    Order_strPaymentStarting            CHAR(1)       NOT NULL DEFAULT 'N',
    Order_strPaymentAuthorised          CHAR(1)       NOT NULL DEFAULT 'N',
    Order_strPaymentConfirmed           CHAR(1)       NOT NULL DEFAULT 'N',
    Order_strOrderMoved                 CHAR(1)       NOT NULL DEFAULT 'N',
    Order_dtmInitiated                  DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Order_dtmLastUpdated                DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (Order_strUserId),
    KEY ixOrder_Booking (Order_strCinemaId, Order_intCalrevelBookingNumber)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Ticket lines of the working order (one row per ticket; package tickets one row per sub ticket).
DROP TABLE IF EXISTS tblOrderTicket;
CREATE TABLE tblOrderTicket (
    OrderT_intTicketId                  INT           NOT NULL AUTO_INCREMENT,
    Order_strUserId                     VARCHAR(64)   NOT NULL,
    OrderT_intSessionId                 INT           NOT NULL DEFAULT 0,
    Price_strCode                       VARCHAR(20)   NOT NULL DEFAULT '',
    OrderT_intTicketPriceInCents        INT           NOT NULL DEFAULT 0,
    OrderT_strSeatsSelected             CHAR(1)       NOT NULL DEFAULT 'N',
    OrderT_strSeatRowId                 VARCHAR(10)   NOT NULL DEFAULT '',
    OrderT_strSeatNum                   VARCHAR(10)   NOT NULL DEFAULT '',
    OrderT_intGridSeatRowId             INT           NOT NULL DEFAULT 0,
    OrderT_intGridSeatNum               INT           NOT NULL DEFAULT 0,
    OrderT_intSequence                  INT           NOT NULL DEFAULT 0,
    OrderT_intPackageGroupNo            INT           NOT NULL DEFAULT 0,
    OrderT_strParentTTypeCode           VARCHAR(20)   NOT NULL DEFAULT '',
    OrderT_strStatus                    VARCHAR(4)    NOT NULL DEFAULT '',
    OrderT_dtmSessionDateTime           DATETIME      NULL,
    Price_strDescription                VARCHAR(100)  NOT NULL DEFAULT '',
    Price_strDescriptionAlt             VARCHAR(100)  NOT NULL DEFAULT '',
    Price_strParentDescription          VARCHAR(100)  NOT NULL DEFAULT '',
    Price_strParentDescriptionAlt       VARCHAR(100)  NOT NULL DEFAULT '',
    OrderT_strMovieName                 VARCHAR(255)  NOT NULL DEFAULT '',
    OrderT_strMovieNameAlt              VARCHAR(255)  NULL,
    OrderT_strMovieID                   VARCHAR(20)   NULL,
    OrderT_strDistribName               VARCHAR(100)  NULL,
    OrderT_strScreenName                VARCHAR(100)  NULL,
    OrderT_intScreenNum                 INT           NULL,
    STax_strCode                        VARCHAR(10)   NULL,
    OrderT_strLoyaltyRecognitionId      VARCHAR(50)   NULL,
    OrderT_strLoyaltyBalanceTypeId      VARCHAR(50)   NULL,
    OrderT_intLoyaltyPointsCost         INT           NULL,
    OrderT_intLoyaltyRecognitionSequence INT          NULL,
    AreaCat_intSeq                      INT           NULL,
    OrderT_strVoucherBarcode            VARCHAR(100)  NULL,
    OrderT_strVoucherPIN                VARCHAR(50)   NULL,
    OrderT_intVoucherRedemptionsRemaining INT         NULL,
    OrderT_strSeatAllocationOn          CHAR(1)       NULL,
    OrderT_strLoyaltyTicket             CHAR(1)       NULL,
    OrderT_strLoyaltyReward             CHAR(1)       NULL,
    OrderT_strMemberCard                CHAR(1)       NULL,
    OrderT_intDiscountInCents           INT           NOT NULL DEFAULT 0,
    OrderT_strDiscRptCode               VARCHAR(50)   NULL,
    OrderT_decDiscLtyPointsCost         DECIMAL(18,4) NULL,
    OrderT_intBookingFeeOverride        INT           NULL,
    OrderT_intTotalTicketFeeInCents     INT           NULL,
    MMC_strName                         VARCHAR(100)  NULL,
    OrderT_ThirdPartyMemberCardNumber   VARCHAR(100)  NULL,
    OrderT_ThirdPartyMemberCardNumberHash VARCHAR(255) NULL,
    PromotionTT_intID                   INT           NULL,
    OrderT_PromotionGroupNumber         INT           NULL,
    OrderT_strTicketTypeHOPK            VARCHAR(50)   NULL,
    OrderT_strFilmHOPK                  VARCHAR(50)   NULL,
    OrderT_strFilmHOCode                VARCHAR(50)   NULL,
    CinOperator_strCode                 VARCHAR(20)   NULL,
    TPriceScheme_intId                  INT           NULL,
    Price_strRedemption                 CHAR(1)       NULL,
    TType_strValidateOnline             CHAR(1)       NULL,
    PRIMARY KEY (OrderT_intTicketId),
    KEY ixOrderT_User (Order_strUserId, OrderT_intSessionId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Concession (inventory) lines of the working order; package concessions carry the parent ticket
-- type code and package group number of their ticket package.
DROP TABLE IF EXISTS tblOrderInventory;
CREATE TABLE tblOrderInventory (
    OrderI_intInventoryId               INT           NOT NULL AUTO_INCREMENT,
    Order_strUserId                     VARCHAR(64)   NOT NULL,
    Item_strItemId                      VARCHAR(20)   NOT NULL DEFAULT '',
    Item_strItemDescription             VARCHAR(255)  NOT NULL DEFAULT '',
    Item_strItemDescriptionAlt          VARCHAR(255)  NOT NULL DEFAULT '',
    Item_strMasterItemCode              VARCHAR(50)   NULL,
    OrderI_intPriceInCents              INT           NOT NULL DEFAULT 0,
    OrderI_intQty                       INT           NOT NULL DEFAULT 0,
    OrderI_intSequence                  INT           NOT NULL DEFAULT 0,
    OrderI_intItemSequence              INT           NULL,
    OrderI_intPackageGroupNo            INT           NOT NULL DEFAULT 0,
    OrderI_strParentTTypeCode           VARCHAR(20)   NOT NULL DEFAULT '',
    OrderI_strStatus                    VARCHAR(4)    NOT NULL DEFAULT '',
    STax_strCode                        VARCHAR(10)   NULL,
    OrderI_intSessionId                 INT           NULL,
    OrderI_strDeliveryCode              VARCHAR(40)   NULL,
    OrderI_strBackOrdered               CHAR(1)       NULL,
    OrderI_strShippingCode              VARCHAR(20)   NULL,
    OrderI_strVoucherBarcode            VARCHAR(100)  NULL,
    OrderI_strPromoCode                 VARCHAR(50)   NULL,
    OrderI_strPromoRptCode              VARCHAR(50)   NULL,
    OrderI_intDiscountInCents           INT           NOT NULL DEFAULT 0,
    OrderI_intDiscountQty               INT           NOT NULL DEFAULT 0,
    OrderI_strDiscRptCode               VARCHAR(50)   NULL,
    OrderI_decDiscLtyPointsCost         DECIMAL(18,4) NULL,
    OrderI_intLoyaltyRecognitionId      VARCHAR(50)   NULL,
    OrderI_strIsLoyaltyMembershipActivation CHAR(1)   NULL,
    OrderI_intLoyaltyRecognitionSequence INT          NULL,
    OrderI_strPurchaseType              VARCHAR(20)   NULL,
    OrderI_strGetBarcodeFromVGC         CHAR(1)       NULL,
    OrderI_strItemHOPK                  VARCHAR(50)   NULL,
    OrderI_strParentItemId              VARCHAR(20)   NULL,
    OrderI_strParentMasterItemCode      VARCHAR(50)   NULL,
    PRIMARY KEY (OrderI_intInventoryId),
    KEY ixOrderI_User (Order_strUserId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Child items chosen inside a concession package (one row per child of an inventory line).
DROP TABLE IF EXISTS tblOrderInvPackageChild;
CREATE TABLE tblOrderInvPackageChild (
    OrderIPC_intId                      INT           NOT NULL AUTO_INCREMENT,
    OrderI_intInventoryId               INT           NOT NULL,
    Order_strUserId                     VARCHAR(64)   NULL,
    Item_strItemId                      VARCHAR(20)   NULL,
    OrderIPC_intPriceInCents            INT           NULL,
    OrderIPC_intQty                     INT           NULL,
    OrderIPC_strParentAlternateItemId   VARCHAR(20)   NULL,
    PRIMARY KEY (OrderIPC_intId),
    KEY ixOrderIPC_Inv (OrderI_intInventoryId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Delivery lines of the working order (LoadOrder reads every column as a string).
DROP TABLE IF EXISTS tblOrderDelivery;
CREATE TABLE tblOrderDelivery (
    OrderD_intDeliveryId                INT           NOT NULL AUTO_INCREMENT,
    Order_strUserId                     VARCHAR(64)   NOT NULL,
    OrderD_strDeliveryCode              VARCHAR(40)   NOT NULL DEFAULT '',
    OrderD_strDeliveryMethod            VARCHAR(20)   NOT NULL DEFAULT '',
    OrderD_strDeliveryComments          VARCHAR(1000) NOT NULL DEFAULT '',
    OrderD_strGiftMessage               VARCHAR(1000) NOT NULL DEFAULT '',
    OrderD_strIsGiftWrapped             CHAR(1)       NOT NULL DEFAULT 'N',
    OrderD_strBillingName               VARCHAR(100)  NOT NULL DEFAULT '',
    OrderD_strBillingCompanyName        VARCHAR(100)  NOT NULL DEFAULT '',
    OrderD_strBillingAddress1           VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strBillingAddress2           VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strBillingAddress3           VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strBillingAddress4           VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strBillingTown               VARCHAR(100)  NOT NULL DEFAULT '',
    OrderD_strBillingCountry            VARCHAR(100)  NOT NULL DEFAULT '',
    OrderD_strBillingPostcode           VARCHAR(20)   NOT NULL DEFAULT '',
    OrderD_strBillingPhoneNumber        VARCHAR(50)   NOT NULL DEFAULT '',
    OrderD_strBillingEmail              VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strDeliveryName              VARCHAR(100)  NOT NULL DEFAULT '',
    OrderD_strDeliveryCompanyName       VARCHAR(100)  NOT NULL DEFAULT '',
    OrderD_strDeliveryAddress1          VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strDeliveryAddress2          VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strDeliveryAddress3          VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strDeliveryAddress4          VARCHAR(255)  NOT NULL DEFAULT '',
    OrderD_strDeliveryTown              VARCHAR(100)  NOT NULL DEFAULT '',
    OrderD_strDeliveryCountry           VARCHAR(100)  NOT NULL DEFAULT '',
    OrderD_strDeliveryPostcode          VARCHAR(20)   NOT NULL DEFAULT '',
    OrderD_strDeliveryPhoneNumber       VARCHAR(50)   NOT NULL DEFAULT '',
    OrderD_strDeliveryEmail             VARCHAR(255)  NOT NULL DEFAULT '',
    PRIMARY KEY (OrderD_intDeliveryId),
    KEY ixOrderD_User (Order_strUserId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Payment lines of the working order (spAddPaymentLine / spUpdatePaymentLine ...).
DROP TABLE IF EXISTS tblOrderPayment;
CREATE TABLE tblOrderPayment (
    OrderP_intPaymentID                 INT           NOT NULL AUTO_INCREMENT,
    Order_strUserId                     VARCHAR(64)   NOT NULL,
    PayType_strType                     VARCHAR(20)   NULL,
    OrderP_intAmount                    INT           NOT NULL DEFAULT 0,
    OrderP_dtmProcessed                 DATETIME      NULL,
    OrderP_strStatus                    VARCHAR(4)    NOT NULL DEFAULT 'U',
    OrderP_strPaymentStatus             VARCHAR(20)   NULL,
    OrderP_strNameOnCard                VARCHAR(100)  NULL,
    OrderP_strCard                      VARCHAR(50)   NULL,
    OrderP_strCardType                  VARCHAR(50)   NULL,
    OrderP_strExpiryMonth               VARCHAR(4)    NULL,
    OrderP_strExpiryYear                VARCHAR(4)    NULL,
    OrderP_strCardIssueNum              VARCHAR(10)   NULL,
    OrderP_strCardValidMonth            VARCHAR(4)    NULL,
    OrderP_strCardValidYear             VARCHAR(4)    NULL,
    OrderP_strSecureStoreId             VARCHAR(100)  NULL,
    OrderP_strTenderCategory            VARCHAR(50)   NULL,
    OrderP_strUseAsBookingRef           CHAR(1)       NULL,
    OrderP_intPaymentSequence           INT           NULL,
    OrderP_intVoidSequence              INT           NULL,
    OrderP_intBilledAmount              INT           NULL,
    OrderP_intRemainingBalance          INT           NULL,
    OrderP_strErrorCode                 VARCHAR(50)   NULL,
    OrderP_strErrorDescription          VARCHAR(1000) NULL,
    OrderP_strTransactionRef            VARCHAR(100)  NULL,
    PRIMARY KEY (OrderP_intPaymentID),
    KEY ixOrderP_User (Order_strUserId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Payment lines that an order dropped (spMovePaymentLines); same columns plus when they moved.
DROP TABLE IF EXISTS tblOrderPaymentExpired;
CREATE TABLE tblOrderPaymentExpired LIKE tblOrderPayment;
ALTER TABLE tblOrderPaymentExpired MODIFY OrderP_intPaymentID INT NOT NULL,
    ADD COLUMN OrderPE_dtmMoved DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP;

-- Print streams (receipt, tickets) kept for an order until it is printed (spSaveOrderPrint).
DROP TABLE IF EXISTS tblOrderPrint;
CREATE TABLE tblOrderPrint (
    OrderP_intPrintId                   INT           NOT NULL AUTO_INCREMENT,
    Order_strUserId                     VARCHAR(64)   NOT NULL,
    OrderP_strPrintDocType              VARCHAR(50)   NOT NULL DEFAULT '',
    OrderP_strPrintSteam                LONGTEXT      NULL,
    OrderP_strCinemaID                  VARCHAR(10)   NULL,
    OrderP_intCalrevelBookingNumber     INT           NULL,
    OrderP_strCustomerEmail             VARCHAR(255)  NULL,
    OrderP_strCustomerName              VARCHAR(255)  NULL,
    OrderP_strCustomerAddress1          VARCHAR(255)  NULL,
    OrderP_strCustomerAddress2          VARCHAR(255)  NULL,
    OrderP_strCustomerZipCode           VARCHAR(20)   NULL,
    OrderP_dtmCreated                   DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (OrderP_intPrintId),
    KEY ixOrderPrint_User (Order_strUserId, OrderP_strPrintDocType)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Extra order data: the validated loyalty member (serialised reply), browser session, expiry time.
DROP TABLE IF EXISTS tblOrderExData;
CREATE TABLE tblOrderExData (
    Order_strUserId                     VARCHAR(64)   NOT NULL,
    OrderEx_strMsg                      LONGTEXT      NOT NULL DEFAULT '',
    OrderEx_strConfirmUserSelection     CHAR(1)       NOT NULL DEFAULT 'N',
    OrderEx_strBrowserSession           VARCHAR(255)  NULL,
    OrderEx_strMbrToBeActivated         LONGTEXT      NOT NULL DEFAULT '',
    OrderEx_strMemberValidatedByPassword CHAR(1)      NOT NULL DEFAULT 'N',
    OrderEx_dtmDateTime                 DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (Order_strUserId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Web payment gateway data of an order (card data masked, gateway ids, errors).
DROP TABLE IF EXISTS tblOrderWebPayment;
CREATE TABLE tblOrderWebPayment (
    OrderWP_strUserId                   VARCHAR(64)   NOT NULL,
    OrderWP_strCardType                 VARCHAR(50)   NULL,
    OrderWP_strBankService              VARCHAR(100)  NULL,
    OrderWP_strWSCode                   VARCHAR(50)   NULL,
    OrderWP_strEmail                    VARCHAR(255)  NULL,
    OrderWP_strPhone                    VARCHAR(50)   NULL,
    OrderWP_strCustName                 VARCHAR(255)  NULL,
    OrderWP_strCardNumber               VARCHAR(50)   NULL,
    OrderWP_strCardExpiryMonth          VARCHAR(4)    NULL,
    OrderWP_strCardExpiryYear           VARCHAR(4)    NULL,
    OrderWP_strCardValidMonth           VARCHAR(4)    NULL,
    OrderWP_strCardValidYear            VARCHAR(4)    NULL,
    OrderWP_strCardIssueNum             VARCHAR(10)   NULL,
    OrderWP_strCardCVC                  VARCHAR(10)   NULL,
    OrderWP_strZipCode                  VARCHAR(20)   NULL,
    OrderWP_strMobileMake               VARCHAR(100)  NULL,
    OrderWP_strMobileModel              VARCHAR(100)  NULL,
    OrderWP_strSMSChecked               CHAR(1)       NULL,
    OrderWP_strLoyaltyCardNumber        VARCHAR(100)  NULL,
    OrderWP_strLanguage                 VARCHAR(20)   NULL,
    OrderWP_strGatewayAuthID            VARCHAR(100)  NULL,
    OrderWP_strCalrevelTransRef         VARCHAR(100)  NULL,
    OrderWP_intAttemptNumber            INT           NOT NULL DEFAULT 0,
    OrderWP_strToken                    VARCHAR(255)  NULL,
    OrderWP_strErrorMessage             VARCHAR(1000) NULL,
    OrderWP_strErrorMessageAlt          VARCHAR(1000) NULL,
    OrderWP_dtmCreated                  DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    OrderWP_dtmLastUpdated              DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (OrderWP_strUserId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Temporary user ids handed to a payment gateway redirect, mapped back to the order's user id.
DROP TABLE IF EXISTS tblOrderIDTemp;
CREATE TABLE tblOrderIDTemp (
    OrderIDT_strTempUserID              VARCHAR(64)   NOT NULL,
    Order_strUserId                     VARCHAR(64)   NOT NULL,
    OrderIDT_dtmCreated                 DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (OrderIDT_strTempUserID),
    KEY ixOrderIDT_User (Order_strUserId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Order history: written by spSaveOrderHistory when an order is paid (or booked unpaid).
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblOrderHistory;
CREATE TABLE tblOrderHistory (
    OrderH_intID                        INT           NOT NULL AUTO_INCREMENT,
    OrderH_strUserId                    VARCHAR(64)   NOT NULL DEFAULT '',
    OrderH_strCustomerId                VARCHAR(32)   NOT NULL DEFAULT '',
    OrderH_strClientId                  VARCHAR(32)   NOT NULL DEFAULT '',
    OrderH_strCinemaId                  VARCHAR(10)   NOT NULL DEFAULT '',
    OrderH_strTransIdTemp               VARCHAR(64)   NULL,
    OrderH_strBookingRef                VARCHAR(64)   NOT NULL DEFAULT '',
    OrderH_intOrderValueinCents         INT           NOT NULL DEFAULT 0,
    OrderH_intTicketValueinCents        INT           NOT NULL DEFAULT 0,
    OrderH_intConcValueinCents          INT           NOT NULL DEFAULT 0,
    OrderH_intBFeeValueinCents          INT           NOT NULL DEFAULT 0,
    OrderH_intFreightValueinCents       INT           NOT NULL DEFAULT 0,
    OrderH_intTicketFeeValueInCents     INT           NULL,
    OrderH_intBookingFeeOverride        INT           NULL,
    OrderH_intRefundValueinCents        INT           NULL,
    OrderH_intCalrevelBookingNumber     INT           NOT NULL DEFAULT 0,
    OrderH_strCalrevelBookingId         VARCHAR(64)   NULL,
    OrderH_intCalrevelTransNumber       INT           NOT NULL DEFAULT 0,
    OrderH_strFirstName                 VARCHAR(100)  NOT NULL DEFAULT '',
    OrderH_strLastName                  VARCHAR(100)  NOT NULL DEFAULT '',
    OrderH_strCustomMemberCode          VARCHAR(30)   NOT NULL DEFAULT '',
    OrderH_strLoyaltyMemberId           VARCHAR(50)   NULL,
    OrderH_strEmail                     VARCHAR(255)  NOT NULL DEFAULT '',
    OrderH_strPhone                     VARCHAR(50)   NOT NULL DEFAULT '',
    OrderH_strPhone2                    VARCHAR(50)   NULL,
    OrderH_strAddress1                  VARCHAR(255)  NULL,
    OrderH_strAddress2                  VARCHAR(255)  NULL,
    OrderH_strZipCode                   VARCHAR(20)   NULL,
    OrderH_strPickupName                VARCHAR(255)  NOT NULL DEFAULT '',
    OrderH_strPickupComments            VARCHAR(1000) NOT NULL DEFAULT '',
    OrderH_intLtyTotalPointsTickets     INT           NULL,
    OrderH_intLtyTotalPointsConcessions INT           NULL,
    OrderH_intLtyTotalPointsBookingFees INT           NULL,
    OrderH_intOfflineTransNo            INT           NULL,
    OrderH_intNumPrintItems             INT           NULL,
    OrderH_strClientClass               VARCHAR(50)   NULL,
    OrderH_strLastPromotionCode         VARCHAR(50)   NULL,
    OrderH_strGroupBookingId            VARCHAR(64)   NULL,
    OrderH_strBookingType               CHAR(1)       NULL,
    OrderH_strCard                      VARCHAR(50)   NOT NULL DEFAULT '',
    OrderH_strPaid                      CHAR(1)       NOT NULL DEFAULT 'N',
    OrderH_strCancelled                 CHAR(1)       NOT NULL DEFAULT 'N',
    OrderH_strPaymentStarting           CHAR(1)       NOT NULL DEFAULT 'N',
    OrderH_strPaymentAuthorised         CHAR(1)       NOT NULL DEFAULT 'N',
    OrderH_strPaymentConfirmed          CHAR(1)       NOT NULL DEFAULT 'N',
    OrderH_strOrderMoved                CHAR(1)       NOT NULL DEFAULT 'N',
    OrderH_strOfflineProcessed          CHAR(1)       NOT NULL DEFAULT 'N',
    OrderH_strEmailConfirmationSent     CHAR(1)       NOT NULL DEFAULT 'N',
    OrderH_strError                     VARCHAR(2000) NULL,
    OrderH_ohsSeatMode                  VARCHAR(20)   NULL,
    OrderH_dtmInitiated                 DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    OrderH_dtmLastUpdated               DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (OrderH_intID),
    KEY ixOrderH_Booking (OrderH_strCinemaId, OrderH_intCalrevelBookingNumber),
    KEY ixOrderH_Trans (OrderH_strCinemaId, OrderH_intCalrevelTransNumber),
    KEY ixOrderH_User (OrderH_strUserId),
    KEY ixOrderH_Email (OrderH_strEmail)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblOrderTicketHistory;
CREATE TABLE tblOrderTicketHistory (
    OrderTH_intTicketId                 INT           NOT NULL AUTO_INCREMENT,
    OrderH_intID                        INT           NOT NULL,
    OrderH_strUserId                    VARCHAR(64)   NOT NULL DEFAULT '',
    OrderTH_intSessionId                INT           NOT NULL DEFAULT 0,
    Price_strCode                       VARCHAR(20)   NOT NULL DEFAULT '',
    OrderTH_intTicketPriceInCents       INT           NOT NULL DEFAULT 0,
    OrderTH_strSeatsSelected            CHAR(1)       NOT NULL DEFAULT 'N',
    OrderTH_strSeatRowId                VARCHAR(10)   NOT NULL DEFAULT '',
    OrderTH_strSeatNum                  VARCHAR(10)   NOT NULL DEFAULT '',
    OrderTH_intGridSeatRowId            INT           NOT NULL DEFAULT 0,
    OrderTH_intGridSeatNum              INT           NOT NULL DEFAULT 0,
    OrderTH_intSequence                 INT           NOT NULL DEFAULT 0,
    OrderTH_intPackageGroupNo           INT           NOT NULL DEFAULT 0,
    OrderTH_strParentTTypeCode          VARCHAR(20)   NOT NULL DEFAULT '',
    OrderTH_strStatus                   VARCHAR(4)    NOT NULL DEFAULT '',
    OrderTH_dtmSessionDateTime          DATETIME      NULL,
    Price_strDescription                VARCHAR(100)  NOT NULL DEFAULT '',
    Price_strDescriptionAlt             VARCHAR(100)  NOT NULL DEFAULT '',
    Price_strParentDescription          VARCHAR(100)  NOT NULL DEFAULT '',
    Price_strParentDescriptionAlt       VARCHAR(100)  NOT NULL DEFAULT '',
    OrderTH_strMovieName                VARCHAR(255)  NOT NULL DEFAULT '',
    OrderTH_strMovieNameAlt             VARCHAR(255)  NULL,
    OrderTH_strMovieID                  VARCHAR(20)   NULL,
    OrderTH_strDistribName              VARCHAR(100)  NULL,
    OrderTH_strScreenName               VARCHAR(100)  NULL,
    OrderTH_intScreenNum                INT           NULL,
    STax_strCode                        VARCHAR(10)   NULL,
    OrderTH_strLoyaltyRecognitionId     VARCHAR(50)   NULL,
    OrderTH_strLoyaltyBalanceTypeId     VARCHAR(50)   NULL,
    OrderTH_intLoyaltyPointsCost        INT           NULL,
    OrderTH_intLoyaltyRecognitionSequence INT         NULL,
    AreaCat_intSeq                      INT           NULL,
    OrderTH_strVoucherBarcode           VARCHAR(100)  NULL,
    OrderTH_strVoucherPIN               VARCHAR(50)   NULL,
    OrderTH_intVoucherRedemptionsRemaining INT        NULL,
    OrderTH_strSeatAllocationOn         CHAR(1)       NULL,
    OrderTH_strLoyaltyTicket            CHAR(1)       NULL,
    OrderTH_strLoyaltyReward            CHAR(1)       NULL,
    OrderTH_strMemberCard               CHAR(1)       NULL,
    OrderTH_intDiscountInCents          INT           NOT NULL DEFAULT 0,
    OrderTH_strDiscRptCode              VARCHAR(50)   NULL,
    OrderTH_decDiscLtyPointsCost        DECIMAL(18,4) NULL,
    OrderTH_intBookingFeeOverride       INT           NULL,
    OrderTH_intTotalTicketFeeInCents    INT           NULL,
    MMC_strName                         VARCHAR(100)  NULL,
    OrderTH_ThirdPartyMemberCardNumber  VARCHAR(100)  NULL,
    OrderTH_ThirdPartyMemberCardNumberHash VARCHAR(255) NULL,
    PromotionTT_intID                   INT           NULL,
    OrderTH_PromotionGroupNumber        INT           NULL,
    OrderTH_strTicketTypeHOPK           VARCHAR(50)   NULL,
    OrderTH_strFilmHOPK                 VARCHAR(50)   NULL,
    OrderTH_strFilmHOCode               VARCHAR(50)   NULL,
    CinOperator_strCode                 VARCHAR(20)   NULL,
    TPriceScheme_intId                  INT           NULL,
    Price_strRedemption                 CHAR(1)       NULL,
    TType_strValidateOnline             CHAR(1)       NULL,
    PRIMARY KEY (OrderTH_intTicketId),
    KEY ixOrderTH_H (OrderH_intID, OrderTH_intSessionId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblOrderInventoryHistory;
CREATE TABLE tblOrderInventoryHistory (
    OrderIH_intInventoryId              INT           NOT NULL AUTO_INCREMENT,
    OrderH_intID                        INT           NOT NULL,
    OrderH_strUserId                    VARCHAR(64)   NOT NULL DEFAULT '',
    Item_strItemId                      VARCHAR(20)   NOT NULL DEFAULT '',
    Item_strItemDescription             VARCHAR(255)  NOT NULL DEFAULT '',
    Item_strItemDescriptionAlt          VARCHAR(255)  NOT NULL DEFAULT '',
    Item_strMasterItemCode              VARCHAR(50)   NULL,
    OrderIH_intPriceInCents             INT           NOT NULL DEFAULT 0,
    OrderIH_intQty                      INT           NOT NULL DEFAULT 0,
    OrderIH_intSequence                 INT           NOT NULL DEFAULT 0,
    OrderIH_intItemSequence             INT           NULL,
    OrderIH_intPackageGroupNo           INT           NOT NULL DEFAULT 0,
    OrderIH_strParentTTypeCode          VARCHAR(20)   NOT NULL DEFAULT '',
    OrderIH_strStatus                   VARCHAR(4)    NOT NULL DEFAULT '',
    STax_strCode                        VARCHAR(10)   NULL,
    OrderIH_intSessionId                INT           NULL,
    OrderIH_strDeliveryCode             VARCHAR(40)   NULL,
    OrderIH_strBackOrdered              CHAR(1)       NULL,
    OrderIH_strShippingCode             VARCHAR(20)   NULL,
    OrderIH_strVoucherBarcode           VARCHAR(100)  NULL,
    OrderIH_strPromoCode                VARCHAR(50)   NULL,
    OrderIH_strPromoRptCode             VARCHAR(50)   NULL,
    OrderIH_intDiscountInCents          INT           NOT NULL DEFAULT 0,
    OrderIH_intDiscountQty              INT           NOT NULL DEFAULT 0,
    OrderIH_strDiscRptCode              VARCHAR(50)   NULL,
    OrderIH_decDiscLtyPointsCost        DECIMAL(18,4) NULL,
    OrderIH_intLoyaltyRecognitionId     VARCHAR(50)   NULL,
    OrderIH_strIsLoyaltyMembershipActivation CHAR(1)  NULL,
    OrderIH_intLoyaltyRecognitionSequence INT         NULL,
    OrderIH_strPurchaseType             VARCHAR(20)   NULL,
    OrderIH_strGetBarcodeFromVGC        CHAR(1)       NULL,
    OrderIH_strItemHOPK                 VARCHAR(50)   NULL,
    OrderIH_strParentItemId             VARCHAR(20)   NULL,
    PRIMARY KEY (OrderIH_intInventoryId),
    KEY ixOrderIH_H (OrderH_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblOrderInvPackageChildHistory;
CREATE TABLE tblOrderInvPackageChildHistory (
    OrderIPCH_intId                     INT           NOT NULL AUTO_INCREMENT,
    OrderH_intID                        INT           NOT NULL,
    OrderIH_intInventoryId              INT           NOT NULL,
    Item_strItemId                      VARCHAR(20)   NULL,
    OrderIPCH_intPriceInCents           INT           NULL,
    OrderIPCH_intQty                    INT           NULL,
    OrderIPCH_strParentAlternateItemId  VARCHAR(20)   NULL,
    PRIMARY KEY (OrderIPCH_intId),
    KEY ixOrderIPCH_H (OrderH_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblOrderDeliveryHistory;
CREATE TABLE tblOrderDeliveryHistory (
    OrderDH_intDeliveryId               INT           NOT NULL AUTO_INCREMENT,
    OrderH_intID                        INT           NOT NULL,
    OrderH_strUserId                    VARCHAR(64)   NOT NULL DEFAULT '',
    OrderDH_strDeliveryCode             VARCHAR(40)   NOT NULL DEFAULT '',
    OrderDH_strDeliveryMethod           VARCHAR(20)   NOT NULL DEFAULT '',
    OrderDH_strDeliveryComments         VARCHAR(1000) NOT NULL DEFAULT '',
    OrderDH_strGiftMessage              VARCHAR(1000) NOT NULL DEFAULT '',
    OrderDH_strIsGiftWrapped            CHAR(1)       NOT NULL DEFAULT 'N',
    OrderDH_strBillingName              VARCHAR(100)  NOT NULL DEFAULT '',
    OrderDH_strBillingCompanyName       VARCHAR(100)  NOT NULL DEFAULT '',
    OrderDH_strBillingAddress1          VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strBillingAddress2          VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strBillingAddress3          VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strBillingAddress4          VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strBillingTown              VARCHAR(100)  NOT NULL DEFAULT '',
    OrderDH_strBillingCountry           VARCHAR(100)  NOT NULL DEFAULT '',
    OrderDH_strBillingPostcode          VARCHAR(20)   NOT NULL DEFAULT '',
    OrderDH_strBillingPhoneNumber       VARCHAR(50)   NOT NULL DEFAULT '',
    OrderDH_strBillingEmail             VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryName             VARCHAR(100)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryCompanyName      VARCHAR(100)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryAddress1         VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryAddress2         VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryAddress3         VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryAddress4         VARCHAR(255)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryTown             VARCHAR(100)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryCountry          VARCHAR(100)  NOT NULL DEFAULT '',
    OrderDH_strDeliveryPostcode         VARCHAR(20)   NOT NULL DEFAULT '',
    OrderDH_strDeliveryPhoneNumber      VARCHAR(50)   NOT NULL DEFAULT '',
    OrderDH_strDeliveryEmail            VARCHAR(255)  NOT NULL DEFAULT '',
    PRIMARY KEY (OrderDH_intDeliveryId),
    KEY ixOrderDH_H (OrderH_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblOrderPaymentHistory;
CREATE TABLE tblOrderPaymentHistory (
    OrderPH_intPaymentID                INT           NOT NULL AUTO_INCREMENT,
    OrderH_intID                        INT           NOT NULL,
    OrderH_strUserId                    VARCHAR(64)   NOT NULL DEFAULT '',
    OrderP_intPaymentID                 INT           NULL,
    PayType_strType                     VARCHAR(20)   NULL,
    OrderPH_strWSCode                   VARCHAR(50)   NULL,
    OrderPH_intAmount                   INT           NOT NULL DEFAULT 0,
    OrderPH_intBilledAmount             INT           NOT NULL DEFAULT 0,
    OrderPH_intRemainingBalance         INT           NULL,
    OrderPH_dtmProcessed                DATETIME      NULL,
    OrderPH_strStatus                   VARCHAR(4)    NULL,
    OrderPH_strPaymentStatus            VARCHAR(20)   NULL,
    OrderPH_strNameOnCard               VARCHAR(100)  NOT NULL DEFAULT '',
    OrderPH_strCard                     VARCHAR(50)   NOT NULL DEFAULT '',
    OrderPH_strCardType                 VARCHAR(50)   NOT NULL DEFAULT '',
    OrderPH_strExpiryMonth              VARCHAR(4)    NOT NULL DEFAULT '',
    OrderPH_strExpiryYear               VARCHAR(4)    NOT NULL DEFAULT '',
    OrderPH_strCardIssueNum             VARCHAR(10)   NULL,
    OrderPH_strCardValidMonth           VARCHAR(4)    NULL,
    OrderPH_strCardValidYear            VARCHAR(4)    NULL,
    OrderPH_strSecureStoreId            VARCHAR(100)  NULL,
    OrderPH_strTenderCategory           VARCHAR(50)   NOT NULL DEFAULT '',
    OrderPH_strUseAsBookingRef          CHAR(1)       NULL,
    OrderPH_intPaymentSequence          INT           NULL,
    OrderPH_intVoidSequence             INT           NULL,
    OrderPH_strErrorCode                VARCHAR(50)   NULL,
    OrderPH_strErrorDescription         VARCHAR(1000) NULL,
    OrderPH_strTransactionRef           VARCHAR(100)  NOT NULL DEFAULT '',
    PRIMARY KEY (OrderPH_intPaymentID),
    KEY ixOrderPH_H (OrderH_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Print streams of concession items kept per sold item (Vss/ConcessionPrinting.vb).
DROP TABLE IF EXISTS tblOrderInventoryPrintHistory;
CREATE TABLE tblOrderInventoryPrintHistory (
    OrderIPH_intId                      INT           NOT NULL AUTO_INCREMENT,
    OrderH_intID                        INT           NULL,
    OrderH_strUserId                    VARCHAR(64)   NULL,
    OrderIH_intItemSequence             INT           NULL,
    Item_strItemId                      VARCHAR(20)   NULL,
    OrderIPH_strPrintDocType            VARCHAR(50)   NULL,
    OrderIPH_strPrintStream             LONGTEXT      NULL,
    OrderIPH_dtmCreated                 DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (OrderIPH_intId),
    KEY ixOrderIPH_H (OrderH_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Order confirmations sent (DataServices.TransactionQueries.vb UpdateOrderConfirmationTracking).
DROP TABLE IF EXISTS tblOrderConfirmTracking;
CREATE TABLE tblOrderConfirmTracking (
    OCTrack_intID                       INT           NOT NULL AUTO_INCREMENT,
    OrderH_intID                        INT           NOT NULL,
    OCTrack_dtmNotificationSent         DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    OCTrack_strIsResent                 CHAR(1)       NOT NULL DEFAULT 'N',
    OCTrack_strEmail                    VARCHAR(255)  NULL,
    OCTrack_strPhone                    VARCHAR(50)   NULL,
    PRIMARY KEY (OCTrack_intID),
    KEY ixOCTrack_H (OrderH_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Refund history (Services/TransactionService.RecordRefund).
DROP TABLE IF EXISTS tblRefundHistory;
CREATE TABLE tblRefundHistory (
    RefundH_intID                       INT           NOT NULL AUTO_INCREMENT,
    RefundH_strUserId                   VARCHAR(64)   NOT NULL DEFAULT '',
    RefundH_intCalrevelBookingNumber    INT           NOT NULL DEFAULT 0,
    RefundH_strCalrevelBookingId        VARCHAR(64)   NULL,
    RefundH_intCalrevelTransNumber      INT           NOT NULL DEFAULT 0,
    RefundH_strCinemaId                 VARCHAR(10)   NOT NULL DEFAULT '',
    RefundH_intRefundValueinCents       INT           NOT NULL DEFAULT 0,
    RefundH_BFeeRefunded                CHAR(1)       NULL,
    RefundH_intBFeeValueinCents         INT           NULL,
    RefundH_strCardNumberOverride       CHAR(1)       NULL,
    RefundH_strRefundReason             VARCHAR(255)  NULL,
    RefundH_strRefundReasonComment      VARCHAR(1000) NULL,
    RefundH_strRefundCard               VARCHAR(50)   NULL,
    RefundH_strOriginalSalesChannel     VARCHAR(50)   NULL,
    RefundH_dtmRefunded                 DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (RefundH_intID),
    KEY ixRefundH_Trans (RefundH_strCinemaId, RefundH_intCalrevelTransNumber)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblRefundTicketHistory;
CREATE TABLE tblRefundTicketHistory (
    RefundTH_intID                      INT           NOT NULL AUTO_INCREMENT,
    RefundH_intID                       INT           NOT NULL,
    RefundTH_strUserId                  VARCHAR(64)   NULL,
    RefundTH_intSessionId               INT           NULL,
    RefundTH_dtmSessionDateTime         DATETIME      NULL,
    RefundTH_strMovieName               VARCHAR(255)  NULL,
    RefundTH_intPackageGroupNo          INT           NOT NULL DEFAULT 0,
    RefundTH_intTicketPriceinCents      INT           NOT NULL DEFAULT 0,
    Price_strCode                       VARCHAR(20)   NULL,
    Price_strDescription                VARCHAR(100)  NULL,
    Price_strParentDescription          VARCHAR(100)  NULL,
    RefundTH_strIsPriorDayRefund        CHAR(1)       NULL,
    RefundTH_strIsTicketCollected       CHAR(1)       NULL,
    RefundTH_strDistribName             VARCHAR(100)  NULL,
    PRIMARY KEY (RefundTH_intID),
    KEY ixRefundTH_H (RefundH_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblRefundInventoryHistory;
CREATE TABLE tblRefundInventoryHistory (
    RefundIH_intID                      INT           NOT NULL AUTO_INCREMENT,
    RefundH_intID                       INT           NOT NULL,
    RefundIH_strUserId                  VARCHAR(64)   NULL,
    Item_strItemId                      VARCHAR(20)   NULL,
    RefundIH_intPackageGroupNo          INT           NOT NULL DEFAULT 0,
    RefundIH_intPriceinCents            INT           NOT NULL DEFAULT 0,
    RefundIH_intQty                     INT           NOT NULL DEFAULT 0,
    Item_strItemDescription             VARCHAR(255)  NULL,
    RefundIH_strIsPriorDayRefund        CHAR(1)       NULL,
    PRIMARY KEY (RefundIH_intID),
    KEY ixRefundIH_H (RefundH_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Orders whose cinema transaction is to be cancelled later (spMoveOrderForCancelling).
DROP TABLE IF EXISTS tblOrderCancelling;
CREATE TABLE tblOrderCancelling (
    OrderC_intID                        INT           NOT NULL AUTO_INCREMENT,
    Order_strCinemaId                   VARCHAR(10)   NOT NULL DEFAULT '',
    Order_strTransIdTemp                VARCHAR(64)   NOT NULL DEFAULT '',
    OrderC_strReserved                  VARCHAR(64)   NULL,
    Order_intPaymentStarting            INT           NOT NULL DEFAULT 0,
    Order_intPaymentAuthorised          INT           NOT NULL DEFAULT 0,
    Order_intOrderMoved                 INT           NOT NULL DEFAULT 0,
    Order_intOrderValueinCents          INT           NOT NULL DEFAULT 0,
    Order_dtmLastUpdated                DATETIME      NULL,
    Order_intExternalSeatingState       INT           NOT NULL DEFAULT 0,
    Order_strClientId                   VARCHAR(32)   NOT NULL DEFAULT '',
    Order_strUserId                     VARCHAR(64)   NOT NULL DEFAULT '',
    OrderC_strProcessed                 CHAR(1)       NOT NULL DEFAULT 'N',
    OrderC_dtmQueued                    DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (OrderC_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Saved cards (DataServices.TransactionQueries.vb, CardWalletClient.vb).
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblCardWallet;
CREATE TABLE tblCardWallet (
    CardWallet_intID                    INT           NOT NULL AUTO_INCREMENT,
    CardWallet_strUID                   VARCHAR(100)  NOT NULL,
    CardWallet_strAccessToken           VARCHAR(64)   NOT NULL,
    CardWallet_strCard64                VARCHAR(255)  NULL,
    CardWallet_strCardExpiry            VARCHAR(20)   NULL,
    CardWallet_strCardToken             VARCHAR(255)  NULL,
    CardWallet_dtmCreated               DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    CardWallet_dtmLastUsed              DATETIME      NULL,
    PRIMARY KEY (CardWallet_intID),
    UNIQUE KEY uxCardWallet_Token (CardWallet_strAccessToken),
    KEY ixCardWallet_UID (CardWallet_strUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Offline mode: a cinema's offline mode (ON, OFF, ONOFF) and state ('X' = offline now), and seats
-- sold while offline. A cinema without a row here is online (mode ON).
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblCinemaOffline;
CREATE TABLE tblCinemaOffline (
    Cinema_strID                        VARCHAR(10)   NOT NULL,
    Cinema_strOfflineMode               VARCHAR(10)   NOT NULL DEFAULT 'ON',
    Cinema_strOfflineState              VARCHAR(4)    NOT NULL DEFAULT '',
    Cinema_curOfflineBFeePerTicket      DECIMAL(18,4) NOT NULL DEFAULT 0,
    Cinema_intOfflineTransNo            INT           NOT NULL DEFAULT 0,
    Cinema_dtmOfflineStateChanged       DATETIME      NULL,
    PRIMARY KEY (Cinema_strID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblOfflineSeatSold;
CREATE TABLE tblOfflineSeatSold (
    OfflineSS_intID                     INT           NOT NULL AUTO_INCREMENT,
    Cinema_strID                        VARCHAR(10)   NOT NULL,
    Session_lngSessionId                INT           NOT NULL,
    Order_intOfflineTransNo             INT           NOT NULL,
    OfflineSS_intSold                   INT           NOT NULL DEFAULT 0,
    OfflineSS_dtmSold                   DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (OfflineSS_intID),
    KEY ixOfflineSS (Cinema_strID, Session_lngSessionId),
    KEY ixOfflineSS_Trans (Cinema_strID, Order_intOfflineTransNo)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Logs: errors (Utility.WriteLogToDB), activity trace (Utility.LogTraceToDatabase), payment log.
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblCalrevelWebClientErrorLog;
CREATE TABLE tblCalrevelWebClientErrorLog (
    Log_intID                           INT           NOT NULL AUTO_INCREMENT,
    Log_strSource                       VARCHAR(255)  NULL,
    Log_strVersion                      VARCHAR(50)   NULL,
    Log_strLoggingMethod                VARCHAR(255)  NULL,
    Log_dtmDateTime                     DATETIME      NULL,
    Log_strDetail                       LONGTEXT      NULL,
    Log_strTicketDetail                 LONGTEXT      NULL,
    Log_strSalesChannel                 VARCHAR(50)   NULL,
    Log_strServerName                   VARCHAR(100)  NULL,
    Log_dtmLogged                       DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (Log_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblWebClientActivityLog;
CREATE TABLE tblWebClientActivityLog (
    ActivityLog_intID                   INT           NOT NULL AUTO_INCREMENT,
    ActivityLog_dtmActivityStart        DATETIME(3)   NULL,
    ActivityLog_dtmActivityEnd          DATETIME(3)   NULL,
    ActivityLog_strCookie               VARCHAR(255)  NULL,
    ActivityLog_strTransIdTemp          VARCHAR(64)   NULL,
    ActivityLog_strType                 VARCHAR(20)   NULL,
    ActivityLog_strAction               LONGTEXT      NULL,
    ActivityLog_strError                CHAR(1)       NULL,
    ActivityLog_strStep                 VARCHAR(10)   NULL,
    PRIMARY KEY (ActivityLog_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Payment module log (named in messages of WebPaymentHistoryService; written by the payment module).
DROP TABLE IF EXISTS tblPaymentLog;
CREATE TABLE tblPaymentLog (
    PaymentLog_intID                    INT           NOT NULL AUTO_INCREMENT,
    PaymentLog_dtmLogged                DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PaymentLog_strTransIdTemp           VARCHAR(64)   NULL,
    PaymentLog_strClientId              VARCHAR(32)   NULL,
    PaymentLog_strRequest               LONGTEXT      NULL,
    PaymentLog_strResponse              LONGTEXT      NULL,
    PRIMARY KEY (PaymentLog_intID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

SET FOREIGN_KEY_CHECKS = 1;
