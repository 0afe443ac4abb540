-- 90_data.sql: the small sample data that the example and the tests run on (MariaDB 10.11).
-- Loaded after the tables and procedures; deletes its own rows first so a reload works.
-- Session times are computed from the load time, so the sessions always lie in the future.
--
-- Ids shared with the Sales Server stand-in (stubs/SalesServer):
--   Cinema          '0001'  "Calrevel Central"   operator 'OP1'   Sales Server on this machine:
--                   Cinema_strServerName '127.0.0.1', Cinema_strUseVSSWebService 'Y',
--                   Cinema_strVSSWebServiceURL 'http://127.0.0.1:8650/WSCalrevelSalesSrvr.asmx',
--                   offline mode 'ON' (tblCinemaOffline: always online), loyalty on (Cinema_strAllowLoyalty 'Y').
--   Screens         1 "Cinema 1" 50 seats (rows A-E x seats 1-10)
--                   2 "Cinema 2" 40 seats (rows A-D x seats 1-10)
--   Films (Movie_strID = Movie_HOFilmCode)
--                   'HO00000001' "The Long Voyage" (M, 120 min)
--                   'HO00000002' "Paper Lanterns"  (PG, 95 min)
--   Sessions (Session_intID, screen, film, time; price group 'STD')
--                   101  screen 1  HO00000001  tomorrow 14:00
--                   102  screen 1  HO00000001  tomorrow 19:00
--                   103  screen 1  HO00000001  day after tomorrow 19:00
--                   201  screen 2  HO00000002  tomorrow 15:00
--                   202  screen 2  HO00000002  tomorrow 20:00
--                   203  screen 2  HO00000002  day after tomorrow 20:00
--   Ticket types (price group 'STD', cents)
--                   'A001' Adult    1500
--                   'C001' Child    1000   (child ticket)
--                   'S001' Senior   1200   (card promotion: cards 411100-411199 only)
--                   'P001' Movie + Popcorn package 2100 = A001 1500 + item '0001' 600
--                   'V001' Voucher redemption 0   (redemption ticket, not in the paid list)
--   Concession items (cents)
--                   '0001' Popcorn Large 650
--                   '0002' Soft Drink    450
--                   '0003' Choc Top      500
--   Delivery methods 'COLL' Collect at cinema 0, 'POST' Post 500
--   Discounts       'TUES' A001 3.00 off; 'LTYPTS' (loyalty only, paid with points): A001 5.00 off,
--                   item '0001' half price
--   Web member      Members_strMSCSSID '5A0C6D1E8F2B4A7C9D3E1F5A7B9C0D21',
--                   member@example.com / password 'secret', loyalty member no '900000001'
--   Workstation     Client_strID 'WEBCLIENT01', Workstation_strCode 'WWW01', sales channel and
--                   class 'WWW'
--   Payment types   VISA, MASTERCARD, AMEX (bank service 'DEMOBANK'), all cinemas
--   A past booking  (order history, for the booking searches): OrderH_intID 1, user id
--                   'SAMPLEUSER0001', cinema '0001', booking number 900001, booking id
--                   'WBK900001', transaction number 900001, payment reference 'TXN-900001',
--                   2 x A001 for session 101 (seats E1, E2) + 1 x item '0001', 3650 cents paid by
--                   VISA '411111xxxxxx1111', member@example.com / loyalty member '900000001'

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblCinemaOperator;
INSERT INTO tblCinemaOperator (CinOperator_strCode, CinOperator_strName, CinOperator_strName_2, CinOperator_intSequence)
VALUES ('OP1', 'Calrevel Cinemas', 'Calrevel Cinemas', 1);

DELETE FROM tblCinema;
INSERT INTO tblCinema (Cinema_strID, Cinema_strName, Cinema_strName_2, Cinema_strNameShort, Cinema_strNameShort_2,
    Cinema_strAddress1, Cinema_strAddress2, Cinema_strAddress3, Cinema_strAddress4, Cinema_strCity, Cinema_strPostCode,
    Cinema_strPhoneNumber, Cinema_strFaxNumber, Cinema_strEmail, Cinema_strBranchCode, Cinema_strLoyaltyCode,
    CinOperator_strCode, Cinema_strStatus, Cinema_intSequence, Cinema_strIsGiftStore, Cinema_intServerOffset,
    Cinema_strServerName, Cinema_strDatabaseName, Cinema_strUseVSSWebService, Cinema_strVSSWebServiceURL,
    Cinema_strUseVSSWebServicePay, Cinema_strVSSWebServiceURLPay, Cinema_intVSSWebServiceTimeout,
    Cinema_strAllowLoyalty, Cinema_strAllowOnlineVoucherValidation, Cinema_strAllowOnlineVoucherRedemption,
    Cinema_strAllowPaymentVoid, Cinema_strAllBookingsUnpaid, Cinema_strLocalPayProcess, Cinema_strSofaSeating)
VALUES ('0001', 'Calrevel Central', 'Calrevel Centre', 'Central', 'Centre',
    '1 Main Street', 'Level 2', 'Central City', '', 'Central City', '1000',
    '+1 555 0100', '+1 555 0101', 'central@example.com', '0001', 'CENTRAL',
    'OP1', 'A', 1, 'N', 0,
    '127.0.0.1', 'CalrevelSales', 'Y', 'http://127.0.0.1:8650/WSCalrevelSalesSrvr.asmx',
    'N', '', 30000,
    'Y', 'Y', 'Y',
    'Y', 'N', 'N', 'N');

-- Offline mode of the cinema (table of 10_orders_tables.sql): mode ON = always online.
DELETE FROM tblCinemaOffline;
INSERT INTO tblCinemaOffline (Cinema_strID, Cinema_strOfflineMode, Cinema_strOfflineState, Cinema_curOfflineBFeePerTicket, Cinema_intOfflineTransNo)
VALUES ('0001', 'ON', '', 0, 0);

DELETE FROM tblCinemaSiteGroup;
INSERT INTO tblCinemaSiteGroup (SiteGroup_strCode, SiteGroup_strName, SiteGroup_strName_2, Cinema_strID)
VALUES ('CITY', 'City cinemas', 'City cinemas', '0001');

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblDistributor;
INSERT INTO tblDistributor (Distrib_strCode, Distrib_strName) VALUES
    ('D01', 'Northern Pictures'),
    ('D02', 'Lantern Films');

DELETE FROM tblFilm;
INSERT INTO tblFilm (Film_strCode, Film_strTitle, Film_strTitleAlt, Film_strRating, Film_strRatingDescription, Film_strGenre,
    Film_intDuration, Film_dtmOpeningDate, Film_strSynopsis, Film_strSynopsisAlt, Film_strDistributor, Film_strURL,
    Film_strTrailerURL, Film_strFeature, Film_strStatus, HOPK)
VALUES
    ('HO00000001', 'The Long Voyage', 'The Long Voyage', 'M', 'Mature themes', 'Drama',
     120, DATE(NOW()) - INTERVAL 7 DAY, 'A crew sails around the world.', 'A crew sails around the world.',
     'Northern Pictures', 'http://example.com/longvoyage', 'http://example.com/longvoyage/trailer', 'Y', 'A', 'HOPK0001'),
    ('HO00000002', 'Paper Lanterns', 'Paper Lanterns', 'PG', 'Parental guidance', 'Family',
     95, DATE(NOW()) - INTERVAL 3 DAY, 'A festival of lights brings a town together.', 'A festival of lights brings a town together.',
     'Lantern Films', 'http://example.com/lanterns', 'http://example.com/lanterns/trailer', 'N', 'A', 'HOPK0002');

DELETE FROM tblFilmPerson;
INSERT INTO tblFilmPerson (Film_strCode, Person_strCode, Person_strFirstName, Person_strLastName, FPerson_strType, FPerson_intSequence) VALUES
    ('HO00000001', 'P0001', 'Ava', 'Marin', 'D', 1),
    ('HO00000001', 'P0002', 'Tom', 'Keel', 'A', 1),
    ('HO00000001', 'P0003', 'Rosa', 'Vane', 'A', 2),
    ('HO00000002', 'P0004', 'Lee', 'Chen', 'D', 1),
    ('HO00000002', 'P0005', 'Mia', 'Hart', 'A', 1);

DELETE FROM tblFilmMedia;
INSERT INTO tblFilmMedia (Film_strCode, Media_strType, Media_intSequence, Media_strPath) VALUES
    ('HO00000001', 'POSTER', 1, '/media/HO00000001/poster.jpg'),
    ('HO00000001', 'TRAILER', 1, '/media/HO00000001/trailer.mp4'),
    ('HO00000002', 'POSTER', 1, '/media/HO00000002/poster.jpg');

DELETE FROM tblMovie;
INSERT INTO tblMovie (Cinema_strID, Movie_strID, Movie_strName, Movie_strName_2, Movie_strRating, Movie_strRating_2,
    Movie_HOFilmCode, Distrib_strCode, Movie_intList_Sequence, Movie_strStatus) VALUES
    ('0001', 'HO00000001', 'The Long Voyage', 'The Long Voyage', 'M', 'M', 'HO00000001', 'D01', 1, 'A'),
    ('0001', 'HO00000002', 'Paper Lanterns', 'Paper Lanterns', 'PG', 'PG', 'HO00000002', 'D02', 2, 'A');

DELETE FROM tblScreen;
INSERT INTO tblScreen (Cinema_strID, Screen_bytNum, Screen_strName, Screen_strName_2, Screen_intSeats) VALUES
    ('0001', 1, 'Cinema 1', 'Cinema 1', 50),
    ('0001', 2, 'Cinema 2', 'Cinema 2', 40);

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblEvent;
INSERT INTO tblEvent (Event_strCode, Event_strName, Event_strName_2, Event_strDescription, Event_dtmStart, Event_dtmEnd, Event_intSequence, Event_strStatus)
VALUES ('FEST', 'Lantern Festival', 'Lantern Festival', 'Family screenings during the festival.',
        DATE(NOW()), DATE(NOW()) + INTERVAL 30 DAY, 1, 'A');

DELETE FROM tblSessions;
INSERT INTO tblSessions (Cinema_strID, Session_intID, Movie_strID, Screen_bytNum, Session_dtmDate_Time,
    Session_strSeatAllocation_On, Session_decSeats_Available, Session_intSeats_Total, Price_strGroup_Code,
    CinOperator_strCode, Format_strCode, Event_strCode, Session_strChildAllowed, Session_strSalesChannels, Session_strStatus) VALUES
    ('0001', 101, 'HO00000001', 1, DATE(NOW()) + INTERVAL 1 DAY + INTERVAL 14 HOUR, 'Y', 50, 50, 'STD', 'OP1', '2D', NULL, 'Y', NULL, 'O'),
    ('0001', 102, 'HO00000001', 1, DATE(NOW()) + INTERVAL 1 DAY + INTERVAL 19 HOUR, 'Y', 50, 50, 'STD', 'OP1', '2D', NULL, 'Y', NULL, 'O'),
    ('0001', 103, 'HO00000001', 1, DATE(NOW()) + INTERVAL 2 DAY + INTERVAL 19 HOUR, 'Y', 50, 50, 'STD', 'OP1', '2D', NULL, 'Y', NULL, 'O'),
    ('0001', 201, 'HO00000002', 2, DATE(NOW()) + INTERVAL 1 DAY + INTERVAL 15 HOUR, 'Y', 40, 40, 'STD', 'OP1', '2D', 'FEST', 'Y', NULL, 'O'),
    ('0001', 202, 'HO00000002', 2, DATE(NOW()) + INTERVAL 1 DAY + INTERVAL 20 HOUR, 'Y', 40, 40, 'STD', 'OP1', '2D', 'FEST', 'Y', NULL, 'O'),
    ('0001', 203, 'HO00000002', 2, DATE(NOW()) + INTERVAL 2 DAY + INTERVAL 20 HOUR, 'Y', 40, 40, 'STD', 'OP1', '2D', 'FEST', 'Y', NULL, 'O');

DELETE FROM tblSessionSalesChannel;

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblTicketType;
INSERT INTO tblTicketType (Cinema_strID, TType_strCode, TType_strDescription, TType_strDescription_2, TType_strHOCode,
    TType_strMemberCard, TType_strShowOnPOS, TType_strLoyaltyOnly, TType_strRedemption, TType_strComplimentary,
    TType_strValidateOnline, TType_strChild, TType_strPackage, MMC_strName, STax_strCode, HOPK) VALUES
    ('0001', 'A001', 'Adult', 'Adult', 'HOADULT', 'N', 'Y', 'N', 'N', 'N', 'N', 'N', 'N', NULL, 'GST', 'TTHOPK01'),
    ('0001', 'C001', 'Child', 'Child', 'HOCHILD', 'N', 'Y', 'N', 'N', 'N', 'N', 'Y', 'N', NULL, 'GST', 'TTHOPK02'),
    ('0001', 'S001', 'Senior', 'Senior', 'HOSENIOR', 'N', 'Y', 'N', 'N', 'N', 'N', 'N', 'N', NULL, 'GST', 'TTHOPK03'),
    ('0001', 'P001', 'Movie + Popcorn', 'Movie + Popcorn', 'HOPACK', 'N', 'Y', 'N', 'N', 'N', 'N', 'N', 'Y', NULL, 'GST', 'TTHOPK04'),
    ('0001', 'V001', 'Voucher', 'Voucher', 'HOVOUCHER', 'N', 'Y', 'N', 'Y', 'N', 'Y', 'N', 'N', NULL, 'GST', 'TTHOPK05');

DELETE FROM tblPrice;
INSERT INTO tblPrice (Cinema_strID, Price_strGroup_Code, Price_strTicket_Type_Code, Price_intTicket_Price, Price_intSurcharge,
    Price_strTicket_Type_Description, Price_strTicket_Type_Description_2, AreaCat_strCode, AreaCat_intSeq,
    Price_intSequence, Price_strATMAvailable, Price_strSalesChannels) VALUES
    ('0001', 'STD', 'A001', 1500, 0, 'Adult', 'Adult', NULL, 0, 1, 'Y', NULL),
    ('0001', 'STD', 'C001', 1000, 0, 'Child', 'Child', NULL, 0, 2, 'Y', NULL),
    ('0001', 'STD', 'S001', 1200, 0, 'Senior', 'Senior', NULL, 0, 3, 'Y', NULL),
    ('0001', 'STD', 'P001', 2100, 0, 'Movie + Popcorn', 'Movie + Popcorn', NULL, 0, 4, 'Y', NULL),
    ('0001', 'STD', 'V001', 0, 0, 'Voucher', 'Voucher', NULL, 0, 5, 'N', NULL);

DELETE FROM tblPricePackage;
INSERT INTO tblPricePackage (Cinema_strID, Price_strTicket_Type_Code, PPack_intSequence, PPack_strType, PPack_strCode,
    PPack_intQuantity, PPack_intPriceEach, PPack_intSurcharge, STax_strCode) VALUES
    ('0001', 'P001', 1, 'T', 'A001', 1, 1500, 0, 'GST'),
    ('0001', 'P001', 2, 'I', '0001', 1, 600, 0, 'GST');

DELETE FROM tblTicketTypeBarcode;
INSERT INTO tblTicketTypeBarcode (Cinema_strID, TType_strCode, TType_strBarcode, TTBarcode_dtmValidFrom, TTBarcode_dtmValidTo, TTBarcode_strStatus)
VALUES ('0001', 'V001', 'VCH0001', NULL, NULL, 'A');

DELETE FROM tblTicketTypeLimit;
INSERT INTO tblTicketTypeLimit (Cinema_strID, TType_strCode, TTLimit_intMinQty, TTLimit_intMaxQty, TTLimit_strClientClass)
VALUES ('0001', 'C001', 0, 6, '');

DELETE FROM tblTicketTypeCardRange;
-- Senior tickets are a card promotion: only cards whose first six digits lie in 411100-411199.
INSERT INTO tblTicketTypeCardRange (Cinema_strID, TType_strCode, CardRange_strFrom, CardRange_strTo)
VALUES ('0001', 'S001', '411100', '411199');
DELETE FROM tblTicketDiscount;
INSERT INTO tblTicketDiscount (Cinema_strID, DiscTicket_strRptCode, TType_strCode, DiscTicket_strDescription, DiscTicket_strDescription_2,
    DiscTicket_strLoyaltyOnly, DiscPrice_strPriceOffVariable, DiscPrice_curPriceOff, DiscPrice_strPercVariable,
    DiscPrice_curPercDiscount, DiscPrice_curFixedPrice, Price_strGroup_Code)
VALUES ('0001', 'TUES', 'A001', 'Tuesday saver', 'Tuesday saver', 'N', 'N', 3.00, 'N', NULL, NULL, NULL),
    -- paid with loyalty points (the loyalty desk's discount R-DSC-PTS, code LTYPTS, 100 points a unit)
    ('0001', 'LTYPTS', 'A001', 'Points discount', 'Points discount', 'Y', 'N', 5.00, 'N', NULL, NULL, NULL);

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblConcessonItems;
INSERT INTO tblConcessonItems (Cinema_strID, Item_strID, Item_strDescription, Item_strItemDescriptionAlt, Item_strExtendedDescription,
    Item_strAltExtendedDescription, Item_intPrice, Item_strMasterItemCode, Item_strRedeemable, Item_strAvailRecognitionOnly,
    Item_strShippingMethod, Item_strBarcode, Item_strPickupRequired, Item_strBookingFee, Item_strCategory, STax_strCode,
    PButton_intID, Item_strClientClasses, Item_strStatus, HOPK) VALUES
    ('0001', '0001', 'Popcorn Large', 'Popcorn Large', 'A large tub of buttered popcorn', 'A large tub of buttered popcorn', 650, 'HOPOP', 'N', 'N', 'N', '', 'Y', 'N', 'Snacks', 'GST', 1, NULL, 'A', 'ITHOPK01'),
    ('0001', '0002', 'Soft Drink', 'Soft Drink', 'A large soft drink', 'A large soft drink', 450, 'HODRINK', 'N', 'N', 'N', '', 'Y', 'N', 'Drinks', 'GST', 2, NULL, 'A', 'ITHOPK02'),
    ('0001', '0003', 'Choc Top', 'Choc Top', 'Vanilla ice cream with a chocolate top', 'Vanilla ice cream with a chocolate top', 500, 'HOCHOC', 'N', 'N', 'N', '', 'Y', 'N', 'Snacks', 'GST', 3, NULL, 'A', 'ITHOPK03');

DELETE FROM tblConcessionItemAlternates;
DELETE FROM tblConcessionDiscount;
INSERT INTO tblConcessionDiscount (Cinema_strID, DiscountT_strCode, Item_strID, DiscountT_strDescription, DiscountT_strLoyaltyOnly,
    DiscountR_strRptCode, DiscountR_strPriceOffVariable, DiscountR_curPriceOff, DiscountR_strPercVariable, DiscountR_curDiscPercent,
    DiscountR_curFixedPrice)
VALUES ('0001', 'LTYPTS', '0001', 'Points discount', 'Y', 'LTYPTS', 'N', NULL, 'N', 50.00, NULL);

DELETE FROM tblDeliveryMethod;
INSERT INTO tblDeliveryMethod (Cinema_strID, DelMethod_strCode, DelMethod_strDescription, DelMethod_strDescriptionAlt,
    DelMethod_intFreightInCents, DelMethod_strAddressRequired, DelMethod_intSequence, DelMethod_strStatus) VALUES
    ('0001', 'COLL', 'Collect at cinema', 'Collect at cinema', 0, 'N', 1, 'A'),
    ('0001', 'POST', 'Post', 'Post', 500, 'Y', 2, 'A');

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblPromotionItem;
DELETE FROM tblPromotionHeader;
INSERT INTO tblPromotionHeader (PromotionH_intID, PromotionH_strPromCode, Cinema_strID, CinOperator_strCode,
    PromotionH_strDescription, PromotionH_strDescription_2, PromotionH_dtmStart, PromotionH_dtmEnd, PromotionH_strStatus)
VALUES (1, 'POPDEAL', '0001', NULL, 'Adult ticket and popcorn', 'Adult ticket and popcorn',
        DATE(NOW()) - INTERVAL 1 DAY, DATE(NOW()) + INTERVAL 60 DAY, 'A');
INSERT INTO tblPromotionItem (PromotionH_intID, PromotionI_intSequence, PromotionI_strType, PromotionI_strCode, PromotionI_intQuantity, PromotionI_intPriceInCents)
VALUES (1, 1, 'T', 'A001', 1, 1500),
       (1, 2, 'I', '0001', 1, 500);

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblWebPaymentConfig;
INSERT INTO tblWebPaymentConfig (Cinema_strID, WebPay_strCardType, WebPay_strDescription, WebPay_strBankService,
    WebPay_strTenderCategory, WebPay_strContinueOnFail, WebPay_intPaymentSequence, WebPay_intVoidSequence, WebPay_strStatus) VALUES
    ('-', 'VISA', 'Visa', 'DEMOBANK', 'CREDIT', 'N', 1, 1, 'A'),
    ('-', 'MASTERCARD', 'MasterCard', 'DEMOBANK', 'CREDIT', 'N', 2, 2, 'A'),
    ('-', 'AMEX', 'American Express', 'DEMOBANK', 'CREDIT', 'N', 3, 3, 'A');

DELETE FROM tblWebPaymentServiceSetting;
INSERT INTO tblWebPaymentServiceSetting (Cinema_strID, WebPay_strBankService, WebPay_strCardType, WebPaySS_strName, WebPaySS_strValue) VALUES
    ('-', 'DEMOBANK', '-', 'MerchantId', 'CALREVEL-DEMO'),
    ('-', 'DEMOBANK', '-', 'Currency', 'USD'),
    ('-', 'DEMOBANK', 'AMEX', 'MerchantId', 'CALREVEL-DEMO-AMEX');

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblMemberLoyaltyLink;
DELETE FROM tblLoyaltyMemberActivation;
DELETE FROM tblLoyaltyMemberEmailChange;
DELETE FROM tblMembers;
INSERT INTO tblMembers (Members_strMSCSSID, Members_strEmailAddress, Members_strPassword, Members_strFirstName, Members_strLastName,
    Members_dtmDateOfBirth, Members_strSex, Members_strPostalAddress1, Members_strPostalAddress2, Members_strPostalAddress3,
    Members_strPostalArea, Members_strPhoneArea, Members_strPhoneNumber, Members_strMobilePhoneNumber,
    Members_strFilmGenrePreference, Members_strComment, Members_intEmailNewsletterEnabled, Members_intMembershipEnabled,
    Members_strLoyaltyMemberNo, Members_strLoyaltyMatched, Members_strLoyaltyCardNo, Members_dtmActivated)
VALUES ('5A0C6D1E8F2B4A7C9D3E1F5A7B9C0D21', 'member@example.com', 'secret', 'Jamie', 'Rivers',
    '1985-04-12', 'F', '12 Harbour Road', 'Central City', '', '1000', '555', '0102', '0400 000 001',
    'Drama', '', 1, 1, '900000001', 'Y', '6000000000000001', NOW());
INSERT INTO tblMemberLoyaltyLink (MemberLoyaltyLink_strLoyaltyMembershipNo, Members_strMSCSSID)
VALUES ('900000001', '5A0C6D1E8F2B4A7C9D3E1F5A7B9C0D21');
INSERT INTO tblLoyaltyMemberActivation (LoyaltyMemberActivation_strLoyaltyMembershipNo, LoyaltyMemberActivation_intActivated,
    LoyaltyMemberActivation_strActivationCode, LoyaltyMemberActivation_dtmActivated)
VALUES ('900000001', 1, 'ACT-900000001', NOW());

-- ---------------------------------------------------------------------------------------------
DELETE FROM tblClient;
INSERT INTO tblClient (Client_strID, Workstation_strCode, Client_strDescription, Client_strSalesChannel, Client_strClientClass, Client_strStatus, Client_strConfigXml)
VALUES ('WEBCLIENT01', 'WWW01', 'Web site', 'WWW', 'WWW', 'A', NULL);

DELETE FROM tblConfigure;
INSERT INTO tblConfigure (Configure_strName, Configure_strValue, Configure_strDescription) VALUES
    ('LoyaltyUsesHOCodes', 'No', 'Yes: loyalty item codes are head office codes'),
    ('DefaultCinemaID', '0001', 'Cinema shown first on the web site'),
    ('BizStartTimeOfDay', '2', 'Hour at which a business day starts'),
    ('SessionDisplayCutOffInMins', '15', 'Minutes before a session when online sales stop'),
    ('MaxTicketsPerOrder', '10', 'Most tickets one order may hold'),
    ('BookingFeePerTicketInCents', '0', 'Booking fee charged per ticket');

DELETE FROM tblProduct;
INSERT INTO tblProduct (Product_strCode, Product_strDescription, Product_intPriceInCents, Product_strStatus)
VALUES ('GIFTCARD', 'Gift card', 5000, 'A');

DELETE FROM tblAddressModuleConfig;
INSERT INTO tblAddressModuleConfig (AMC_strCode, AMC_strDescription, AMC_strURL, AMC_strStatus)
VALUES ('NONE', 'No address verification', '', 'I');

DELETE FROM tblMobile;
INSERT INTO tblMobile (Mobile_strMake, Mobile_strModel, Mobile_strBarcodeCapable, Mobile_intScreenWidth, Mobile_intScreenHeight) VALUES
    ('Generic', 'Smartphone', 'Y', 1080, 1920),
    ('Generic', 'Feature phone', 'N', 240, 320);

-- ---------------------------------------------------------------------------------------------
-- A past booking in the order history (tables of 10_orders_tables.sql).
DELETE FROM tblOrderTicketHistory WHERE OrderH_intID = 1;
DELETE FROM tblOrderInventoryHistory WHERE OrderH_intID = 1;
DELETE FROM tblOrderPaymentHistory WHERE OrderH_intID = 1;
DELETE FROM tblOrderHistory WHERE OrderH_intID = 1;
INSERT INTO tblOrderHistory (OrderH_intID, OrderH_strUserId, OrderH_strClientId, OrderH_strCinemaId, OrderH_strBookingRef,
    OrderH_intOrderValueinCents, OrderH_intTicketValueinCents, OrderH_intConcValueinCents, OrderH_intCalrevelBookingNumber,
    OrderH_strCalrevelBookingId, OrderH_intCalrevelTransNumber, OrderH_strFirstName, OrderH_strLastName, OrderH_strLoyaltyMemberId,
    OrderH_strEmail, OrderH_strPhone, OrderH_strCard, OrderH_strPaid, OrderH_strPaymentConfirmed, OrderH_strClientClass, OrderH_dtmInitiated)
VALUES (1, 'SAMPLEUSER0001', 'WEBCLIENT01', '0001', 'BKREF900001', 3650, 3000, 650, 900001, 'WBK900001', 900001,
    'Jamie', 'Rivers', '900000001', 'member@example.com', '0400 000 001', '411111xxxxxx1111', 'Y', 'Y', 'WWW', NOW() - INTERVAL 1 DAY);
INSERT INTO tblOrderTicketHistory (OrderH_intID, OrderH_strUserId, OrderTH_intSessionId, Price_strCode, OrderTH_intTicketPriceInCents,
    OrderTH_strSeatsSelected, OrderTH_strSeatRowId, OrderTH_strSeatNum, OrderTH_intSequence, OrderTH_strStatus, OrderTH_dtmSessionDateTime,
    Price_strDescription, Price_strDescriptionAlt, OrderTH_strMovieName, OrderTH_strMovieNameAlt, OrderTH_strMovieID, OrderTH_strScreenName, OrderTH_intScreenNum)
SELECT 1, 'SAMPLEUSER0001', s.Session_intID, 'A001', 1500, 'Y', 'E', CAST(n.n AS CHAR), n.n, 'B', s.Session_dtmDate_Time,
    'Adult', 'Adult', 'The Long Voyage', 'The Long Voyage', 'HO00000001', 'Cinema 1', 1
FROM tblSessions s JOIN (SELECT 1 AS n UNION ALL SELECT 2) n
WHERE s.Cinema_strID = '0001' AND s.Session_intID = 101;
INSERT INTO tblOrderInventoryHistory (OrderH_intID, OrderH_strUserId, Item_strItemId, Item_strItemDescription, Item_strItemDescriptionAlt,
    OrderIH_intPriceInCents, OrderIH_intQty, OrderIH_intSequence, OrderIH_strStatus)
VALUES (1, 'SAMPLEUSER0001', '0001', 'Popcorn Large', 'Popcorn Large', 650, 1, 3, 'B');
INSERT INTO tblOrderPaymentHistory (OrderH_intID, OrderH_strUserId, PayType_strType, OrderPH_intAmount, OrderPH_intBilledAmount,
    OrderPH_strNameOnCard, OrderPH_strCard, OrderPH_strCardType, OrderPH_strExpiryMonth, OrderPH_strExpiryYear, OrderPH_strTenderCategory,
    OrderPH_strTransactionRef, OrderPH_dtmProcessed)
VALUES (1, 'SAMPLEUSER0001', 'VISA', 3650, 3650, 'J RIVERS', '411111xxxxxx1111', 'VISA', '12', '2030', 'CREDIT', 'TXN-900001', NOW() - INTERVAL 1 DAY);
