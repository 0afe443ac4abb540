-- 11_catalogue_tables.sql: the catalogue tables of the web database (MariaDB 10.11), the side
-- that DataServices reads: cinemas and their settings, operators, site groups, films and people,
-- media paths, movies, screens, events, sessions, ticket types and prices, package contents,
-- limits, barcodes, discounts, concession items, delivery methods, promotions, payment types
-- and their bank/service settings, web members, loyalty links, activations, email-change
-- verification, workstations (clients), config settings, products, mobiles.
-- The order side (tblOrder*, tblOrderHistory*, tblCardWallet, tblCinemaOffline, logs ...) is in
-- 10_orders_tables.sql.  Column names are the ones the callers in src/ read.
-- Money is in cents (int) unless the name says cur/dec.  Flags are 'Y'/'N' unless noted.

-- ---------------------------------------------------------------------------------------------
-- Cinemas, operators, site groups
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblCinemaOperator;
CREATE TABLE tblCinemaOperator (
    CinOperator_strCode        VARCHAR(10)  NOT NULL PRIMARY KEY,
    CinOperator_strName        VARCHAR(100) NOT NULL,
    CinOperator_strName_2      VARCHAR(100) NULL,
    CinOperator_intSequence    INT          NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- One row per cinema (site).  The Sales Server settings (server name, web service URLs and
-- timeout) are read by spGetCinemaServerName (20_orders_procs.sql) and by GetCinemaSetting.
DROP TABLE IF EXISTS tblCinema;
CREATE TABLE tblCinema (
    Cinema_strID                            VARCHAR(10)  NOT NULL PRIMARY KEY,
    Cinema_strName                          VARCHAR(100) NOT NULL,
    Cinema_strName_2                        VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strNameShort                     VARCHAR(30)  NOT NULL DEFAULT '',
    Cinema_strNameShort_2                   VARCHAR(30)  NOT NULL DEFAULT '',
    Cinema_strAddress1                      VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strAddress2                      VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strAddress3                      VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strAddress4                      VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strCity                          VARCHAR(50)  NOT NULL DEFAULT '',
    Cinema_strPostCode                      VARCHAR(20)  NOT NULL DEFAULT '',
    Cinema_strPhoneNumber                   VARCHAR(30)  NOT NULL DEFAULT '',
    Cinema_strFaxNumber                     VARCHAR(30)  NOT NULL DEFAULT '',
    Cinema_strEmail                         VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strBranchCode                    VARCHAR(10)  NOT NULL DEFAULT '',
    Cinema_strLoyaltyCode                   VARCHAR(20)  NOT NULL DEFAULT '',
    CinOperator_strCode                     VARCHAR(10)  NULL,
    Cinema_strStatus                        CHAR(1)      NOT NULL DEFAULT 'A',   -- A active, I inactive
    Cinema_intSequence                      INT          NOT NULL DEFAULT 0,
    Cinema_strIsGiftStore                   CHAR(1)      NOT NULL DEFAULT 'N',
    Cinema_intServerOffset                  INT          NOT NULL DEFAULT 0,     -- minutes
    -- Sales Server connection
    Cinema_strServerName                    VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strDatabaseName                  VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strUseVSSWebService              CHAR(1)      NOT NULL DEFAULT 'N',
    Cinema_strVSSWebServiceURL              VARCHAR(255) NOT NULL DEFAULT '',
    Cinema_strUseVSSWebServicePay           CHAR(1)      NOT NULL DEFAULT 'N',
    Cinema_strVSSWebServiceURLPay           VARCHAR(255) NOT NULL DEFAULT '',
    Cinema_intVSSWebServiceTimeout          INT          NOT NULL DEFAULT 0,     -- ms, 0 = default
    -- settings ('Y' = on for every client class, or a list of classes like '|WWW|KIOSK|')
    Cinema_strAllowLoyalty                  VARCHAR(100) NOT NULL DEFAULT 'N',
    Cinema_strAllowOnlineVoucherValidation  VARCHAR(100) NOT NULL DEFAULT 'N',
    Cinema_strAllowOnlineVoucherRedemption  VARCHAR(100) NOT NULL DEFAULT 'N',
    Cinema_strAllowPaymentVoid              VARCHAR(100) NOT NULL DEFAULT 'N',
    Cinema_strAllBookingsUnpaid             CHAR(1)      NOT NULL DEFAULT 'N',
    Cinema_strLocalPayProcess               CHAR(1)      NOT NULL DEFAULT 'N',
    Cinema_strSofaSeating                   CHAR(1)      NOT NULL DEFAULT 'N'
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblCinemaSiteGroup;
CREATE TABLE tblCinemaSiteGroup (
    SiteGroup_strCode          VARCHAR(10)  NOT NULL,
    SiteGroup_strName          VARCHAR(100) NOT NULL,
    SiteGroup_strName_2        VARCHAR(100) NOT NULL DEFAULT '',
    Cinema_strID               VARCHAR(10)  NOT NULL,
    PRIMARY KEY (SiteGroup_strCode, Cinema_strID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Films (head office), people, media paths; movies (a film as a cinema sells it); screens
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblFilm;
CREATE TABLE tblFilm (
    Film_strCode               VARCHAR(20)  NOT NULL PRIMARY KEY,         -- head office film code
    Film_strTitle              VARCHAR(200) NOT NULL,
    Film_strTitleAlt           VARCHAR(200) NOT NULL DEFAULT '',
    Film_strRating             VARCHAR(20)  NOT NULL DEFAULT '',
    Film_strRatingDescription  VARCHAR(200) NOT NULL DEFAULT '',
    Film_strGenre              VARCHAR(50)  NOT NULL DEFAULT '',
    Film_intDuration           INT          NOT NULL DEFAULT 0,           -- minutes
    Film_dtmOpeningDate        DATETIME     NULL,
    Film_strSynopsis           TEXT         NULL,
    Film_strSynopsisAlt        TEXT         NULL,
    Film_strDistributor        VARCHAR(100) NOT NULL DEFAULT '',
    Film_strURL                VARCHAR(255) NOT NULL DEFAULT '',
    Film_strTrailerURL         VARCHAR(255) NOT NULL DEFAULT '',
    Film_strFeature            CHAR(1)      NOT NULL DEFAULT 'N',         -- featured film
    Film_strStatus             CHAR(1)      NOT NULL DEFAULT 'A',
    HOPK                       VARCHAR(20)  NOT NULL DEFAULT ''
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblFilmPerson;
CREATE TABLE tblFilmPerson (
    Film_strCode               VARCHAR(20)  NOT NULL,
    Person_strCode             VARCHAR(20)  NOT NULL,
    Person_strFirstName        VARCHAR(100) NOT NULL DEFAULT '',
    Person_strLastName         VARCHAR(100) NOT NULL DEFAULT '',
    FPerson_strType            CHAR(1)      NOT NULL DEFAULT 'A',         -- A actor, D director, P producer
    FPerson_intSequence        INT          NOT NULL DEFAULT 0,
    PRIMARY KEY (Film_strCode, Person_strCode, FPerson_strType)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblFilmMedia;
CREATE TABLE tblFilmMedia (
    Film_strCode               VARCHAR(20)  NOT NULL,
    Media_strType              VARCHAR(20)  NOT NULL,                     -- POSTER, TRAILER, STILL ...
    Media_intSequence          INT          NOT NULL DEFAULT 0,
    Media_strPath              VARCHAR(255) NOT NULL,
    PRIMARY KEY (Film_strCode, Media_strType, Media_intSequence)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblDistributor;
CREATE TABLE tblDistributor (
    Distrib_strCode            VARCHAR(10)  NOT NULL PRIMARY KEY,
    Distrib_strName            VARCHAR(100) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblMovie;
CREATE TABLE tblMovie (
    Cinema_strID               VARCHAR(10)  NOT NULL,
    Movie_strID                VARCHAR(20)  NOT NULL,
    Movie_strName              VARCHAR(200) NOT NULL,
    Movie_strName_2            VARCHAR(200) NOT NULL DEFAULT '',
    Movie_strRating            VARCHAR(20)  NOT NULL DEFAULT '',
    Movie_strRating_2          VARCHAR(20)  NOT NULL DEFAULT '',
    Movie_HOFilmCode           VARCHAR(20)  NOT NULL DEFAULT '',          -- tblFilm.Film_strCode
    Distrib_strCode            VARCHAR(10)  NULL,
    Movie_intList_Sequence     INT          NOT NULL DEFAULT 0,
    Movie_strStatus            CHAR(1)      NOT NULL DEFAULT 'A',
    PRIMARY KEY (Cinema_strID, Movie_strID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblScreen;
CREATE TABLE tblScreen (
    Cinema_strID               VARCHAR(10)  NOT NULL,
    Screen_bytNum              TINYINT UNSIGNED NOT NULL,
    Screen_strName             VARCHAR(50)  NOT NULL,
    Screen_strName_2           VARCHAR(50)  NOT NULL DEFAULT '',
    Screen_intSeats            INT          NOT NULL DEFAULT 0,
    PRIMARY KEY (Cinema_strID, Screen_bytNum)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Events and sessions
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblEvent;
CREATE TABLE tblEvent (
    Event_strCode              VARCHAR(20)  NOT NULL PRIMARY KEY,
    Event_strName              VARCHAR(100) NOT NULL,
    Event_strName_2            VARCHAR(100) NOT NULL DEFAULT '',
    Event_strDescription       TEXT         NULL,
    Event_dtmStart             DATETIME     NULL,
    Event_dtmEnd               DATETIME     NULL,
    Event_intSequence          INT          NOT NULL DEFAULT 0,
    Event_strStatus            CHAR(1)      NOT NULL DEFAULT 'A'
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- One row per showtime.  Session_strID is the text form of Session_intID (given SQL in
-- Order.ActionCalrevelPayment.vb updates Session_decSeats_Available by Cinema_strID and Session_strID).
-- Session_strSalesChannels: NULL = sold to every client class, else a list like '|WWW|KIOSK|'.
DROP TABLE IF EXISTS tblSessions;
CREATE TABLE tblSessions (
    Cinema_strID                   VARCHAR(10)  NOT NULL,
    Session_intID                  INT          NOT NULL,
    Session_strID                  VARCHAR(10)  AS (CAST(Session_intID AS CHAR)) PERSISTENT,
    Movie_strID                    VARCHAR(20)  NOT NULL,
    Screen_bytNum                  TINYINT UNSIGNED NOT NULL,
    Session_dtmDate_Time           DATETIME     NOT NULL,
    Session_strSeatAllocation_On   CHAR(1)      NOT NULL DEFAULT 'Y',
    Session_decSeats_Available     DECIMAL(10,0) NOT NULL DEFAULT 0,
    Session_intSeats_Total         INT          NOT NULL DEFAULT 0,
    Price_strGroup_Code            VARCHAR(10)  NOT NULL,                 -- tblPrice group
    CinOperator_strCode            VARCHAR(10)  NOT NULL DEFAULT '',
    Format_strCode                 VARCHAR(10)  NOT NULL DEFAULT '',
    Event_strCode                  VARCHAR(20)  NULL,
    Session_strChildAllowed        CHAR(1)      NOT NULL DEFAULT 'Y',
    Session_strSalesChannels       VARCHAR(100) NULL,
    Session_strStatus              CHAR(1)      NOT NULL DEFAULT 'O',     -- O open, C closed
    PRIMARY KEY (Cinema_strID, Session_intID),
    KEY ixSessions_strID (Cinema_strID, Session_strID),
    KEY ixSessions_Movie (Cinema_strID, Movie_strID, Session_dtmDate_Time)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Per sales channel: until when a session is in its advance booking period (members only).
DROP TABLE IF EXISTS tblSessionSalesChannel;
CREATE TABLE tblSessionSalesChannel (
    Cinema_strID                       VARCHAR(10) NOT NULL,
    Session_intID                      INT         NOT NULL,
    SalesChl_strShortCode              VARCHAR(10) NOT NULL,
    SessionSC_dtmAdvanceBookingEndUtc  DATETIME    NULL,
    PRIMARY KEY (Cinema_strID, Session_intID, SalesChl_strShortCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Ticket types and prices
-- ---------------------------------------------------------------------------------------------
-- A ticket type of a cinema (the Sales Server's ticket type code, TType_strCode).
DROP TABLE IF EXISTS tblTicketType;
CREATE TABLE tblTicketType (
    Cinema_strID               VARCHAR(10)  NOT NULL,
    TType_strCode              VARCHAR(10)  NOT NULL,
    TType_strDescription       VARCHAR(100) NOT NULL,
    TType_strDescription_2     VARCHAR(100) NOT NULL DEFAULT '',
    TType_strHOCode            VARCHAR(20)  NOT NULL DEFAULT '',
    TType_strMemberCard        CHAR(1)      NOT NULL DEFAULT 'N',
    TType_strShowOnPOS         CHAR(1)      NOT NULL DEFAULT 'Y',
    TType_strLoyaltyOnly       CHAR(1)      NOT NULL DEFAULT 'N',
    TType_strRedemption        CHAR(1)      NOT NULL DEFAULT 'N',         -- voucher redemption
    TType_strComplimentary     CHAR(1)      NOT NULL DEFAULT 'N',
    TType_strValidateOnline    CHAR(1)      NOT NULL DEFAULT 'N',
    TType_strChild             CHAR(1)      NOT NULL DEFAULT 'N',
    TType_strPackage           CHAR(1)      NOT NULL DEFAULT 'N',
    MMC_strName                VARCHAR(50)  NULL,                         -- member card authorisation provider
    STax_strCode               VARCHAR(10)  NOT NULL DEFAULT '',
    HOPK                       VARCHAR(20)  NOT NULL DEFAULT '',
    PRIMARY KEY (Cinema_strID, TType_strCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- The price of a ticket type in a price group (sessions name their group); AreaCat_strCode
-- NULL = any seating area.  Price_strTicket_Type_Code = TType_strCode.
DROP TABLE IF EXISTS tblPrice;
CREATE TABLE tblPrice (
    Cinema_strID                        VARCHAR(10)  NOT NULL,
    Price_strGroup_Code                 VARCHAR(10)  NOT NULL,
    Price_strTicket_Type_Code           VARCHAR(10)  NOT NULL,
    Price_intTicket_Price               INT          NOT NULL DEFAULT 0,  -- cents
    Price_intSurcharge                  INT          NOT NULL DEFAULT 0,  -- cents
    Price_strTicket_Type_Description    VARCHAR(100) NULL,                -- NULL = ticket type's
    Price_strTicket_Type_Description_2  VARCHAR(100) NULL,
    AreaCat_strCode                     VARCHAR(10)  NULL,
    AreaCat_intSeq                      INT          NOT NULL DEFAULT 0,
    Price_intSequence                   INT          NOT NULL DEFAULT 0,
    Price_strATMAvailable               CHAR(1)      NOT NULL DEFAULT 'Y',
    Price_strSalesChannels              VARCHAR(100) NULL,                -- NULL = all client classes
    PRIMARY KEY (Cinema_strID, Price_strGroup_Code, Price_strTicket_Type_Code)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Contents of a package ticket type: ticket ('T', PPack_strCode = TType_strCode) and
-- concession ('I', PPack_strCode = Item_strID) lines.
DROP TABLE IF EXISTS tblPricePackage;
CREATE TABLE tblPricePackage (
    Cinema_strID               VARCHAR(10)  NOT NULL,
    Price_strTicket_Type_Code  VARCHAR(10)  NOT NULL,                     -- the package ticket type
    PPack_intSequence          INT          NOT NULL,
    PPack_strType              CHAR(1)      NOT NULL,
    PPack_strCode              VARCHAR(20)  NOT NULL,
    PPack_intQuantity          INT          NOT NULL DEFAULT 1,
    PPack_intPriceEach         INT          NOT NULL DEFAULT 0,           -- cents
    PPack_intSurcharge         INT          NOT NULL DEFAULT 0,           -- cents
    STax_strCode               VARCHAR(10)  NOT NULL DEFAULT '',
    PRIMARY KEY (Cinema_strID, Price_strTicket_Type_Code, PPack_intSequence)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblTicketTypeBarcode;
CREATE TABLE tblTicketTypeBarcode (
    Cinema_strID               VARCHAR(10)  NOT NULL,
    TType_strCode              VARCHAR(10)  NOT NULL,
    TType_strBarcode           VARCHAR(50)  NOT NULL,
    TTBarcode_dtmValidFrom     DATETIME     NULL,
    TTBarcode_dtmValidTo       DATETIME     NULL,
    TTBarcode_strStatus        CHAR(1)      NOT NULL DEFAULT 'A',
    PRIMARY KEY (Cinema_strID, TType_strBarcode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Overrides of how many tickets of a type one order may hold (Cinema_strID '-' = all cinemas).
DROP TABLE IF EXISTS tblTicketTypeLimit;
CREATE TABLE tblTicketTypeLimit (
    Cinema_strID               VARCHAR(10)  NOT NULL,
    TType_strCode              VARCHAR(10)  NOT NULL,
    TTLimit_intMinQty          INT          NOT NULL DEFAULT 0,
    TTLimit_intMaxQty          INT          NOT NULL DEFAULT 0,
    TTLimit_strClientClass     VARCHAR(20)  NOT NULL DEFAULT '',
    PRIMARY KEY (Cinema_strID, TType_strCode, TTLimit_strClientClass)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Card number ranges (first six digits) that a ticket type is restricted to.
DROP TABLE IF EXISTS tblTicketTypeCardRange;
CREATE TABLE tblTicketTypeCardRange (
    Cinema_strID               VARCHAR(10)  NOT NULL,
    TType_strCode              VARCHAR(10)  NOT NULL,
    CardRange_strFrom          CHAR(6)      NOT NULL,
    CardRange_strTo            CHAR(6)      NOT NULL,
    PRIMARY KEY (Cinema_strID, TType_strCode, CardRange_strFrom)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Ticket discounts (read by spGetCinemaTicketDiscounts, and by spGetTicketDiscounts of the order
-- side with @DiscTicket_strRptCode / @DiscTicket_strLoyaltyOnly).
DROP TABLE IF EXISTS tblTicketDiscount;
CREATE TABLE tblTicketDiscount (
    Cinema_strID                    VARCHAR(10)  NOT NULL,
    DiscTicket_strRptCode           VARCHAR(20)  NOT NULL,
    TType_strCode                   VARCHAR(10)  NOT NULL,
    DiscTicket_strDescription       VARCHAR(100) NOT NULL DEFAULT '',
    DiscTicket_strDescription_2     VARCHAR(100) NOT NULL DEFAULT '',
    DiscTicket_strLoyaltyOnly       CHAR(1)      NOT NULL DEFAULT 'N',
    DiscPrice_strPriceOffVariable   CHAR(1)      NOT NULL DEFAULT 'N',
    DiscPrice_curPriceOff           DECIMAL(12,2) NULL,
    DiscPrice_strPercVariable       CHAR(1)      NOT NULL DEFAULT 'N',
    DiscPrice_curPercDiscount       DECIMAL(12,2) NULL,
    DiscPrice_curFixedPrice         DECIMAL(12,2) NULL,
    Price_strGroup_Code             VARCHAR(10)  NULL,                    -- NULL = every price group
    PRIMARY KEY (Cinema_strID, DiscTicket_strRptCode, TType_strCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Concessions
-- ---------------------------------------------------------------------------------------------
-- (the table name keeps the spelling of the given SQL in DataServices.10/11.vb)
DROP TABLE IF EXISTS tblConcessonItems;
CREATE TABLE tblConcessonItems (
    Cinema_strID                    VARCHAR(10)  NOT NULL,
    Item_strID                      VARCHAR(20)  NOT NULL,
    Item_strDescription             VARCHAR(100) NOT NULL,
    Item_strItemDescriptionAlt      VARCHAR(100) NOT NULL DEFAULT '',
    Item_strExtendedDescription     VARCHAR(500) NOT NULL DEFAULT '',
    Item_strAltExtendedDescription  VARCHAR(500) NOT NULL DEFAULT '',
    Item_intPrice                   INT          NOT NULL DEFAULT 0,     -- cents
    Item_strMasterItemCode          VARCHAR(20)  NOT NULL DEFAULT '',    -- head office item code
    Item_strRedeemable              CHAR(1)      NOT NULL DEFAULT 'N',   -- 'L' = loyalty card item
    Item_strAvailRecognitionOnly    CHAR(1)      NOT NULL DEFAULT 'N',
    Item_strShippingMethod          CHAR(1)      NOT NULL DEFAULT 'N',   -- N none, V voucher, P post ...
    Item_strBarcode                 VARCHAR(50)  NOT NULL DEFAULT '',
    Item_strPickupRequired          CHAR(1)      NOT NULL DEFAULT 'N',
    Item_strBookingFee              CHAR(1)      NOT NULL DEFAULT 'N',
    Item_strCategory                VARCHAR(50)  NOT NULL DEFAULT '',
    STax_strCode                    VARCHAR(10)  NOT NULL DEFAULT '',
    PButton_intID                   INT          NULL,                   -- display sequence
    Item_strClientClasses           VARCHAR(100) NULL,                   -- NULL = all client classes
    Item_strStatus                  CHAR(1)      NOT NULL DEFAULT 'A',
    HOPK                            VARCHAR(20)  NOT NULL DEFAULT '',
    PRIMARY KEY (Cinema_strID, Item_strID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Alternate (substitute) items of an item: given SQL joins ItemAlt_strID to Item_strID.
DROP TABLE IF EXISTS tblConcessionItemAlternates;
CREATE TABLE tblConcessionItemAlternates (
    Cinema_strID               VARCHAR(10)  NOT NULL,
    ItemAlt_strID              VARCHAR(20)  NOT NULL,
    ItemAlt_strAlternateID     VARCHAR(20)  NOT NULL,
    ItemAlt_intSequence        INT          NOT NULL DEFAULT 0,
    PRIMARY KEY (Cinema_strID, ItemAlt_strID, ItemAlt_strAlternateID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Concession discounts (read by spGetConcessionDiscounts of the order side).
DROP TABLE IF EXISTS tblConcessionDiscount;
CREATE TABLE tblConcessionDiscount (
    Cinema_strID                    VARCHAR(10)  NOT NULL,
    DiscountT_strCode               VARCHAR(20)  NOT NULL,
    Item_strID                      VARCHAR(20)  NOT NULL,
    DiscountT_strDescription        VARCHAR(100) NOT NULL DEFAULT '',
    DiscountT_strLoyaltyOnly        CHAR(1)      NOT NULL DEFAULT 'N',
    DiscountR_strRptCode            VARCHAR(20)  NOT NULL,
    DiscountR_strPriceOffVariable   CHAR(1)      NOT NULL DEFAULT 'N',
    DiscountR_curPriceOff           DECIMAL(12,2) NULL,
    DiscountR_strPercVariable       CHAR(1)      NOT NULL DEFAULT 'N',
    DiscountR_curDiscPercent        DECIMAL(12,2) NULL,
    DiscountR_curFixedPrice         DECIMAL(12,2) NULL,
    PRIMARY KEY (Cinema_strID, DiscountT_strCode, Item_strID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Delivery methods for concessions sent out (Cinema_strID '-' = all cinemas).
DROP TABLE IF EXISTS tblDeliveryMethod;
CREATE TABLE tblDeliveryMethod (
    Cinema_strID                    VARCHAR(10)  NOT NULL,
    DelMethod_strCode               VARCHAR(10)  NOT NULL,
    DelMethod_strDescription        VARCHAR(100) NOT NULL,
    DelMethod_strDescriptionAlt     VARCHAR(100) NOT NULL DEFAULT '',
    DelMethod_intFreightInCents     INT          NOT NULL DEFAULT 0,
    DelMethod_strAddressRequired    CHAR(1)      NOT NULL DEFAULT 'N',
    DelMethod_intSequence           INT          NOT NULL DEFAULT 0,
    DelMethod_strStatus             CHAR(1)      NOT NULL DEFAULT 'A',
    PRIMARY KEY (Cinema_strID, DelMethod_strCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Promotions
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblPromotionHeader;
CREATE TABLE tblPromotionHeader (
    PromotionH_intID            INT          NOT NULL AUTO_INCREMENT PRIMARY KEY,
    PromotionH_strPromCode      VARCHAR(20)  NOT NULL,
    Cinema_strID                VARCHAR(10)  NULL,                       -- NULL = every cinema
    CinOperator_strCode         VARCHAR(10)  NULL,                       -- NULL = every operator
    PromotionH_strDescription   VARCHAR(200) NOT NULL DEFAULT '',
    PromotionH_strDescription_2 VARCHAR(200) NOT NULL DEFAULT '',
    PromotionH_dtmStart         DATETIME     NOT NULL,
    PromotionH_dtmEnd           DATETIME     NOT NULL,
    PromotionH_strStatus        CHAR(1)      NOT NULL DEFAULT 'A',
    UNIQUE KEY uxPromotion (PromotionH_strPromCode, Cinema_strID, CinOperator_strCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Items of a promotion: ticket types ('T') and concession items ('I').
DROP TABLE IF EXISTS tblPromotionItem;
CREATE TABLE tblPromotionItem (
    PromotionH_intID            INT          NOT NULL,
    PromotionI_intSequence      INT          NOT NULL,
    PromotionI_strType          CHAR(1)      NOT NULL,
    PromotionI_strCode          VARCHAR(20)  NOT NULL,
    PromotionI_intQuantity      INT          NOT NULL DEFAULT 1,
    PromotionI_intPriceInCents  INT          NULL,
    PRIMARY KEY (PromotionH_intID, PromotionI_intSequence)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Payment types, their bank services and service settings (Cinema_strID '-' = all cinemas)
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblWebPaymentConfig;
CREATE TABLE tblWebPaymentConfig (
    Cinema_strID                VARCHAR(10)  NOT NULL,
    WebPay_strCardType          VARCHAR(20)  NOT NULL,                   -- VISA, AMEX, ...
    WebPay_strDescription       VARCHAR(100) NOT NULL DEFAULT '',
    WebPay_strBankService       VARCHAR(50)  NOT NULL DEFAULT '',
    WebPay_strTenderCategory    VARCHAR(20)  NOT NULL DEFAULT 'CREDIT',
    WebPay_strContinueOnFail    CHAR(1)      NOT NULL DEFAULT 'N',
    WebPay_intPaymentSequence   INT          NOT NULL DEFAULT 0,
    WebPay_intVoidSequence      INT          NOT NULL DEFAULT 0,
    WebPay_strStatus            CHAR(1)      NOT NULL DEFAULT 'A',
    PRIMARY KEY (Cinema_strID, WebPay_strCardType)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblWebPaymentServiceSetting;
CREATE TABLE tblWebPaymentServiceSetting (
    Cinema_strID                VARCHAR(10)  NOT NULL,
    WebPay_strBankService       VARCHAR(50)  NOT NULL,
    WebPay_strCardType          VARCHAR(20)  NOT NULL DEFAULT '-',       -- '-' = every card type
    WebPaySS_strName            VARCHAR(50)  NOT NULL,
    WebPaySS_strValue           VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (Cinema_strID, WebPay_strBankService, WebPay_strCardType, WebPaySS_strName)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Web members, loyalty links, activations, email-change verification
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblMembers;
CREATE TABLE tblMembers (
    Members_strMSCSSID                  VARCHAR(32)  NOT NULL PRIMARY KEY,
    Members_strEmailAddress             VARCHAR(100) NOT NULL,
    Members_strPassword                 VARCHAR(100) NOT NULL DEFAULT '',
    Members_strFirstName                VARCHAR(50)  NOT NULL DEFAULT '',
    Members_strLastName                 VARCHAR(50)  NOT NULL DEFAULT '',
    Members_dtmDateOfBirth              DATETIME     NULL,
    Members_strSex                      CHAR(1)      NOT NULL DEFAULT '',
    Members_strPostalAddress1           VARCHAR(100) NOT NULL DEFAULT '',
    Members_strPostalAddress2           VARCHAR(100) NOT NULL DEFAULT '',
    Members_strPostalAddress3           VARCHAR(100) NOT NULL DEFAULT '',
    Members_strPostalArea               VARCHAR(20)  NOT NULL DEFAULT '',
    Members_strPhoneArea                VARCHAR(10)  NOT NULL DEFAULT '',
    Members_strPhoneNumber              VARCHAR(30)  NOT NULL DEFAULT '',
    Members_strMobilePhoneNumber        VARCHAR(30)  NOT NULL DEFAULT '',
    Members_strFilmGenrePreference      VARCHAR(100) NOT NULL DEFAULT '',
    Members_strComment                  VARCHAR(500) NOT NULL DEFAULT '',
    Members_intEmailNewsletterEnabled   INT          NOT NULL DEFAULT 0,
    Members_intMembershipEnabled        INT          NOT NULL DEFAULT 0,     -- 1 once activated
    Members_strLoyaltyMemberNo          VARCHAR(30)  NOT NULL DEFAULT '',
    Members_strLoyaltyMatched           CHAR(1)      NOT NULL DEFAULT 'N',
    Members_strLoyaltyCardNo            VARCHAR(30)  NOT NULL DEFAULT '',
    Members_dtmCreated                  DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Members_dtmModified                 DATETIME     NULL,
    Members_dtmActivated                DATETIME     NULL,
    UNIQUE KEY uxMembers_Email (Members_strEmailAddress)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblMemberLoyaltyLink;
CREATE TABLE tblMemberLoyaltyLink (
    MemberLoyaltyLink_strLoyaltyMembershipNo  VARCHAR(30) NOT NULL,
    Members_strMSCSSID                        VARCHAR(32) NOT NULL,
    MemberLoyaltyLink_dtmCreated              DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (MemberLoyaltyLink_strLoyaltyMembershipNo, Members_strMSCSSID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblLoyaltyMemberActivation;
CREATE TABLE tblLoyaltyMemberActivation (
    LoyaltyMemberActivation_intID                 INT          NOT NULL AUTO_INCREMENT PRIMARY KEY,
    LoyaltyMemberActivation_strLoyaltyMembershipNo VARCHAR(30) NOT NULL,
    LoyaltyMemberActivation_intActivated          INT          NOT NULL DEFAULT 0,
    LoyaltyMemberActivation_strActivationCode     VARCHAR(500) NULL,
    LoyaltyMemberActivation_dtmCreated            DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    LoyaltyMemberActivation_dtmActivated          DATETIME     NULL,
    KEY ixLoyaltyMemberActivation_No (LoyaltyMemberActivation_strLoyaltyMembershipNo)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblLoyaltyMemberEmailChange;
CREATE TABLE tblLoyaltyMemberEmailChange (
    LoyaltyMemberEmailChange_intID                  INT          NOT NULL AUTO_INCREMENT PRIMARY KEY,
    LoyaltyMemberEmailChange_strLoyaltyMembershipNo VARCHAR(30)  NOT NULL,
    LoyaltyMemberEmailChange_strNewEmailAddress     VARCHAR(100) NOT NULL,
    LoyaltyMemberEmailChange_intVerified            INT          NOT NULL DEFAULT 0,
    LoyaltyMemberEmailChange_strVerificationCode    VARCHAR(500) NULL,
    LoyaltyMemberEmailChange_dtmTimeOfRequest       DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    KEY ixLoyaltyMemberEmailChange_No (LoyaltyMemberEmailChange_strLoyaltyMembershipNo)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------------------------------------
-- Workstations (clients), config settings, products, address module, mobiles
-- ---------------------------------------------------------------------------------------------
DROP TABLE IF EXISTS tblClient;
CREATE TABLE tblClient (
    Client_strID               VARCHAR(50)  NOT NULL PRIMARY KEY,
    Workstation_strCode        VARCHAR(50)  NOT NULL,
    Client_strDescription      VARCHAR(200) NOT NULL DEFAULT '',
    Client_strSalesChannel     VARCHAR(20)  NOT NULL DEFAULT '',
    Client_strClientClass      VARCHAR(20)  NOT NULL DEFAULT '',
    Client_strStatus           CHAR(1)      NOT NULL DEFAULT 'A',
    Client_strConfigXml        TEXT         NULL,
    Client_dtmCreated          DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Client_dtmModified         DATETIME     NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Site-wide settings by name (given SQL in DataServices.ConstructorsAndClients.vb / DataServices.LoyaltyQueries.vb).
DROP TABLE IF EXISTS tblConfigure;
CREATE TABLE tblConfigure (
    Configure_strName          VARCHAR(100) NOT NULL PRIMARY KEY,
    Configure_strValue         VARCHAR(1000) NOT NULL DEFAULT '',
    Configure_strDescription   VARCHAR(500) NOT NULL DEFAULT ''
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Products sold on the web site outside a cinema (given SQL: select * ... Product_strCode).
DROP TABLE IF EXISTS tblProduct;
CREATE TABLE tblProduct (
    Product_strCode            VARCHAR(20)  NOT NULL PRIMARY KEY,
    Product_strDescription     VARCHAR(200) NOT NULL DEFAULT '',
    Product_intPriceInCents    INT          NOT NULL DEFAULT 0,
    Product_strStatus          CHAR(1)      NOT NULL DEFAULT 'A'
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Address verification modules (given SQL counts the rows with AMC_strStatus 'A').
DROP TABLE IF EXISTS tblAddressModuleConfig;
CREATE TABLE tblAddressModuleConfig (
    AMC_strCode                VARCHAR(20)  NOT NULL PRIMARY KEY,
    AMC_strDescription         VARCHAR(200) NOT NULL DEFAULT '',
    AMC_strURL                 VARCHAR(255) NOT NULL DEFAULT '',
    AMC_strStatus              CHAR(1)      NOT NULL DEFAULT 'I'
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DROP TABLE IF EXISTS tblMobile;
CREATE TABLE tblMobile (
    Mobile_strMake             VARCHAR(50)  NOT NULL,
    Mobile_strModel            VARCHAR(50)  NOT NULL,
    Mobile_strBarcodeCapable   CHAR(1)      NOT NULL DEFAULT 'N',
    Mobile_intScreenWidth      INT          NOT NULL DEFAULT 0,
    Mobile_intScreenHeight     INT          NOT NULL DEFAULT 0,
    PRIMARY KEY (Mobile_strMake, Mobile_strModel)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
