-- 21_dataservices_procs.sql: the stored procedures that only DataServices*.vb calls (MariaDB
-- 10.11), with two views and two helper functions they share.  Catalogue tables are in
-- 11_catalogue_tables.sql, the order and order history tables in 10_orders_tables.sql.
-- Conventions (the SQL Server stand-in calls these by name): parameters are named as the
-- callers name them, without '@'; callers send most values as text, so numbers and dates are
-- taken as VARCHAR and converted here; outputs are INOUT; a caller that reads the return value
-- gets it from OUT RETURN_VALUE.  Columns are always qualified, because a parameter named like a
-- column would otherwise win over the column.

DELIMITER $$

-- 1 when a flag sent by a caller means yes ('Y', '1', 'True', '-1'), else 0.
DROP FUNCTION IF EXISTS fnIsYes$$
CREATE FUNCTION fnIsYes(v VARCHAR(20)) RETURNS INT DETERMINISTIC
BEGIN
    RETURN IF(UPPER(TRIM(IFNULL(v, ''))) IN ('Y', 'YES', '1', 'TRUE', '-1'), 1, 0);
END$$

-- 1 when a row restricted to the client classes in a list like '|WWW|KIOSK|' (NULL, '' or 'Y' =
-- every class) may be shown to client class cls (NULL or '' = no client class filter).
DROP FUNCTION IF EXISTS fnClassAllowed$$
CREATE FUNCTION fnClassAllowed(list VARCHAR(100), cls VARCHAR(50)) RETURNS INT DETERMINISTIC
BEGIN
    IF IFNULL(list, '') IN ('', 'Y') OR IFNULL(cls, '') = '' THEN
        RETURN 1;
    END IF;
    RETURN IF(INSTR(UPPER(list), CONCAT('|', UPPER(cls), '|')) > 0, 1, 0);
END$$

DELIMITER ;

-- A session with its cinema, operator, screen, movie, film and distributor.
CREATE OR REPLACE VIEW vwSessionDetail AS
SELECT s.Cinema_strID, c.Cinema_strName, c.Cinema_strName_2,
       s.Session_intID, s.Session_strID, s.Session_dtmDate_Time, s.Session_strSeatAllocation_On,
       s.Session_decSeats_Available, s.Session_intSeats_Total, s.Session_strStatus,
       s.Session_strChildAllowed, s.Session_strSalesChannels, s.Price_strGroup_Code,
       s.CinOperator_strCode, IFNULL(o.CinOperator_strName, '') AS CinOperator_strName,
       s.Format_strCode, s.Event_strCode,
       s.Screen_bytNum, IFNULL(sc.Screen_strName, CONCAT('Screen ', s.Screen_bytNum)) AS Screen_strName,
       IFNULL(sc.Screen_strName_2, '') AS Screen_strName_2,
       s.Movie_strID, m.Movie_strName, m.Movie_strName_2, m.Movie_strRating, m.Movie_strRating_2,
       m.Movie_HOFilmCode, m.Movie_intList_Sequence, IFNULL(d.Distrib_strName, '') AS Distrib_strName,
       IFNULL(f.HOPK, '') AS HOPK, IFNULL(f.Film_intDuration, 0) AS Film_intDuration,
       IFNULL(f.Film_strGenre, '') AS Film_strGenre, c.Cinema_strIsGiftStore
FROM tblSessions s
JOIN tblCinema c ON c.Cinema_strID = s.Cinema_strID
JOIN tblMovie m ON m.Cinema_strID = s.Cinema_strID AND m.Movie_strID = s.Movie_strID
LEFT JOIN tblScreen sc ON sc.Cinema_strID = s.Cinema_strID AND sc.Screen_bytNum = s.Screen_bytNum
LEFT JOIN tblCinemaOperator o ON o.CinOperator_strCode = s.CinOperator_strCode
LEFT JOIN tblDistributor d ON d.Distrib_strCode = m.Distrib_strCode
LEFT JOIN tblFilm f ON f.Film_strCode = m.Movie_HOFilmCode;

-- The ticket types priced for a session (its price group), one row per price.
-- IsLoyaltyOnly / IsPaid are 1 or 0 (GetTicketTypeList compares them with 1).
CREATE OR REPLACE VIEW vwSessionTicketType AS
SELECT s.Cinema_strID, s.Session_intID, s.Session_strID, s.Session_strChildAllowed, p.Price_strGroup_Code,
       p.Price_strTicket_Type_Code, p.Price_strTicket_Type_Code AS Price_strCode,
       COALESCE(p.Price_strTicket_Type_Description, t.TType_strDescription) AS Price_strTicket_Type_Description,
       COALESCE(p.Price_strTicket_Type_Description_2, NULLIF(t.TType_strDescription_2, ''), t.TType_strDescription) AS Price_strTicket_Type_Description_2,
       p.Price_intTicket_Price, p.Price_intSurcharge, p.AreaCat_strCode, p.AreaCat_intSeq, p.Price_intSequence,
       p.Price_strATMAvailable, p.Price_strSalesChannels,
       t.TType_strChild AS Price_strChild_Ticket, t.TType_strPackage AS Price_strPackage,
       t.TType_strRedemption AS Price_strRedemption, t.TType_strComplimentary AS Price_strComplimentary,
       t.TType_strCode, t.TType_strHOCode, t.TType_strMemberCard, t.TType_strShowOnPOS, t.TType_strValidateOnline,
       t.MMC_strName, t.STax_strCode, t.HOPK,
       IF(t.TType_strLoyaltyOnly = 'Y', 1, 0) AS IsLoyaltyOnly,
       IF(t.TType_strRedemption = 'Y' OR t.TType_strComplimentary = 'Y', 0, 1) AS IsPaid
FROM tblSessions s
JOIN tblPrice p ON p.Cinema_strID = s.Cinema_strID AND p.Price_strGroup_Code = s.Price_strGroup_Code
JOIN tblTicketType t ON t.Cinema_strID = p.Cinema_strID AND t.TType_strCode = p.Price_strTicket_Type_Code;

DELIMITER $$

-- =============================================================================================
-- Cinemas
-- =============================================================================================

-- DataServices.GetCinemaList / GetCinemaOVVSettings: active cinemas, narrowed by any filter given
-- (film name and business date: the cinema shows it to the client class; operator; one cinema;
-- gift stores 'N' = left out), ordered by operator first when OrderByOperator is Y.  The
-- operator's name comes with every row, so IncludeCinemaOperator changes nothing.
DROP PROCEDURE IF EXISTS spGetCinemas$$
CREATE PROCEDURE spGetCinemas(
    IN Movie_strName VARCHAR(200), IN CinOperator_strCode VARCHAR(10), IN IncludeCinemaOperator VARCHAR(10),
    IN OrderByOperator VARCHAR(10), IN ClientClass VARCHAR(50), IN Cinema_strID VARCHAR(10),
    IN BizDate VARCHAR(30), IN BizStartTimeOfDay VARCHAR(10), IN IncludeGiftStores VARCHAR(10))
BEGIN
    DECLARE vStart INT DEFAULT IFNULL(CAST(NULLIF(BizStartTimeOfDay, '') AS SIGNED), 0);
    DECLARE vBizDate DATE DEFAULT DATE(NULLIF(BizDate, ''));
    SELECT c.*, IFNULL(o.CinOperator_strName, '') AS CinOperator_strName,
           IFNULL(o.CinOperator_strName_2, '') AS CinOperator_strName_2
    FROM tblCinema c
    LEFT JOIN tblCinemaOperator o ON o.CinOperator_strCode = c.CinOperator_strCode
    WHERE c.Cinema_strStatus = 'A'
      AND (IFNULL(Cinema_strID, '') = '' OR c.Cinema_strID = Cinema_strID)
      AND (IFNULL(CinOperator_strCode, '') = '' OR c.CinOperator_strCode = CinOperator_strCode)
      AND (IFNULL(IncludeGiftStores, 'Y') <> 'N' OR c.Cinema_strIsGiftStore <> 'Y')
      AND ((IFNULL(Movie_strName, '') = '' AND vBizDate IS NULL) OR EXISTS (
            SELECT 1 FROM vwSessionDetail v
            WHERE v.Cinema_strID = c.Cinema_strID AND v.Session_strStatus = 'O'
              AND v.Session_dtmDate_Time > NOW()
              AND (IFNULL(Movie_strName, '') = '' OR v.Movie_strName = Movie_strName)
              AND (vBizDate IS NULL OR DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR) = vBizDate)
              AND fnClassAllowed(v.Session_strSalesChannels, ClientClass) = 1))
    ORDER BY IF(fnIsYes(OrderByOperator) = 1, IFNULL(o.CinOperator_strName, ''), ''),
             c.Cinema_intSequence, c.Cinema_strName;
END$$

-- DataServices.GetCinemasAll: every cinema, whatever its status.
DROP PROCEDURE IF EXISTS spGetCinemasAll$$
CREATE PROCEDURE spGetCinemasAll()
BEGIN
    SELECT c.*, IFNULL(o.CinOperator_strName, '') AS CinOperator_strName
    FROM tblCinema c
    LEFT JOIN tblCinemaOperator o ON o.CinOperator_strCode = c.CinOperator_strCode
    ORDER BY c.Cinema_intSequence, c.Cinema_strName;
END$$

-- DataServices.GetCinemaNameBySession: the cinema (and operator) of a session.
DROP PROCEDURE IF EXISTS spGetCinemaNameBySession$$
CREATE PROCEDURE spGetCinemaNameBySession(IN Session_intID VARCHAR(20), IN Cinema_strID VARCHAR(10), IN IncludeCinemaOperator VARCHAR(10))
BEGIN
    SELECT v.Cinema_strID, v.Cinema_strName, v.Cinema_strName_2, v.Session_intID,
           v.CinOperator_strCode, v.CinOperator_strName
    FROM vwSessionDetail v
    WHERE v.Session_intID = Session_intID
      AND (IFNULL(Cinema_strID, '') = '' OR v.Cinema_strID = Cinema_strID);
END$$

-- DataServices.GetCinemaLoyaltyCode: the cinema row (Cinema_strLoyaltyCode ...).
DROP PROCEDURE IF EXISTS spGetCinemaDetails$$
CREATE PROCEDURE spGetCinemaDetails(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT c.*, IFNULL(o.CinOperator_strName, '') AS CinOperator_strName
    FROM tblCinema c
    LEFT JOIN tblCinemaOperator o ON o.CinOperator_strCode = c.CinOperator_strCode
    WHERE c.Cinema_strID = Cinema_strID;
END$$

-- DataServices.GetCinemaOpName: the operator that runs a session.
DROP PROCEDURE IF EXISTS spGetCinemaOpName$$
CREATE PROCEDURE spGetCinemaOpName(IN Cinema_strID VARCHAR(10), IN Session_strID VARCHAR(20))
BEGIN
    SELECT v.Cinema_strID, v.Session_strID, v.CinOperator_strCode, v.CinOperator_strName
    FROM vwSessionDetail v
    WHERE v.Cinema_strID = Cinema_strID AND v.Session_strID = Session_strID;
END$$

-- DataServices.GetCinemaPhoneDetails: contact details of a cinema.
DROP PROCEDURE IF EXISTS spGetCinemaPhoneDetails$$
CREATE PROCEDURE spGetCinemaPhoneDetails(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT c.Cinema_strID, c.Cinema_strName, c.Cinema_strName_2, c.Cinema_strPhoneNumber,
           c.Cinema_strFaxNumber, c.Cinema_strEmail
    FROM tblCinema c
    WHERE c.Cinema_strID = Cinema_strID;
END$$

-- DataServices.GetCinemaSofaSetting.
DROP PROCEDURE IF EXISTS spGetCinemaSofaSetting$$
CREATE PROCEDURE spGetCinemaSofaSetting(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT c.Cinema_strID, c.Cinema_strSofaSeating
    FROM tblCinema c
    WHERE c.Cinema_strID = Cinema_strID;
END$$

-- DataServices.GetCinemaServerOffset (scalar): minutes between the cinema's clock and ours.
DROP PROCEDURE IF EXISTS spGetCinemaServerOffset$$
CREATE PROCEDURE spGetCinemaServerOffset(IN CinemaID VARCHAR(10))
BEGIN
    SELECT c.Cinema_intServerOffset
    FROM tblCinema c
    WHERE c.Cinema_strID = CinemaID;
END$$

-- DataServices.GetCinemaSiteGroups (sent as SQL text without parameters).
DROP PROCEDURE IF EXISTS spGetCinemaSiteGroups$$
CREATE PROCEDURE spGetCinemaSiteGroups()
BEGIN
    SELECT g.SiteGroup_strCode, g.SiteGroup_strName, g.SiteGroup_strName_2, g.Cinema_strID, c.Cinema_strName
    FROM tblCinemaSiteGroup g
    JOIN tblCinema c ON c.Cinema_strID = g.Cinema_strID
    ORDER BY g.SiteGroup_strName, c.Cinema_intSequence, c.Cinema_strName;
END$$

-- =============================================================================================
-- Movies, films, people, media
-- =============================================================================================

-- DataServices.GetMovieList: the movies with sessions still to come, narrowed by cinema,
-- operator, client class and business date; one row per movie (per operator when ordering by
-- operator).
DROP PROCEDURE IF EXISTS spGetMovies$$
CREATE PROCEDURE spGetMovies(
    IN Cinema_strID VARCHAR(10), IN CinOperator_strCode VARCHAR(10), IN OrderByOperator VARCHAR(10),
    IN ClientClass VARCHAR(50), IN BizDate VARCHAR(30), IN BizStartTimeOfDay VARCHAR(10), IN IncludeGiftStores VARCHAR(10))
BEGIN
    DECLARE vStart INT DEFAULT IFNULL(CAST(NULLIF(BizStartTimeOfDay, '') AS SIGNED), 0);
    DECLARE vBizDate DATE DEFAULT DATE(NULLIF(BizDate, ''));
    DECLARE vByOp INT DEFAULT fnIsYes(OrderByOperator);
    SELECT MIN(v.Movie_strID) AS Movie_strID, v.Movie_strName, MIN(v.Movie_strName_2) AS Movie_strName_2,
           MIN(v.Movie_strRating) AS Movie_strRating, MIN(v.Movie_strRating_2) AS Movie_strRating_2,
           v.Movie_HOFilmCode, MIN(v.HOPK) AS HOPK, MIN(v.Film_intDuration) AS Film_intDuration,
           MIN(v.Film_strGenre) AS Film_strGenre, MIN(v.Distrib_strName) AS Distrib_strName,
           IF(vByOp = 1, v.CinOperator_strCode, '') AS CinOperator_strCode,
           IF(vByOp = 1, MIN(v.CinOperator_strName), '') AS CinOperator_strName,
           MIN(v.Movie_intList_Sequence) AS Movie_intList_Sequence,
           MIN(v.Session_dtmDate_Time) AS Session_dtmFirst, COUNT(*) AS Session_intCount
    FROM vwSessionDetail v
    WHERE v.Session_strStatus = 'O' AND v.Session_dtmDate_Time > NOW()
      AND (IFNULL(Cinema_strID, '') = '' OR v.Cinema_strID = Cinema_strID)
      AND (IFNULL(CinOperator_strCode, '') = '' OR v.CinOperator_strCode = CinOperator_strCode)
      AND (IFNULL(IncludeGiftStores, 'Y') <> 'N' OR v.Cinema_strIsGiftStore <> 'Y')
      AND (vBizDate IS NULL OR DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR) = vBizDate)
      AND fnClassAllowed(v.Session_strSalesChannels, ClientClass) = 1
    GROUP BY v.Movie_strName, v.Movie_HOFilmCode, IF(vByOp = 1, v.CinOperator_strCode, '')
    ORDER BY IF(vByOp = 1, MIN(v.CinOperator_strName), ''), MIN(v.Movie_intList_Sequence), v.Movie_strName;
END$$

-- DataServices.GetMovieID: the id of a movie by its name (at a cinema when one is given).
DROP PROCEDURE IF EXISTS spGetMovieID$$
CREATE PROCEDURE spGetMovieID(IN Cinema_strID VARCHAR(10), IN Movie_strName VARCHAR(200))
BEGIN
    SELECT m.Cinema_strID, m.Movie_strID, m.Movie_strName, m.Movie_HOFilmCode
    FROM tblMovie m
    WHERE m.Movie_strName = Movie_strName
      AND (IFNULL(Cinema_strID, '') = '' OR m.Cinema_strID = Cinema_strID);
END$$

-- DataServices.GetMovieFromHOCode: a cinema's movie for a head office film code.
DROP PROCEDURE IF EXISTS spGetMovieFromHOCode$$
CREATE PROCEDURE spGetMovieFromHOCode(IN Cinema_strID VARCHAR(10), IN Movie_HOFilmCode VARCHAR(20))
BEGIN
    SELECT m.*
    FROM tblMovie m
    WHERE m.Movie_HOFilmCode = Movie_HOFilmCode
      AND (IFNULL(Cinema_strID, '') = '' OR m.Cinema_strID = Cinema_strID);
END$$

-- DataServices.GetMovieInfo: film details.  With a title, that film; without one, by
-- ComingShowingOrFeature: NowShowing (sessions to come for the client class), ComingSoon (opens
-- later and has no session yet) or Feature (featured films).
DROP PROCEDURE IF EXISTS spGetMovieInfo$$
CREATE PROCEDURE spGetMovieInfo(IN Film_strTitle VARCHAR(200), IN ComingShowingOrFeature VARCHAR(20), IN ClientClass VARCHAR(50))
BEGIN
    DECLARE vMode VARCHAR(20) DEFAULT UPPER(IFNULL(NULLIF(ComingShowingOrFeature, ''), 'NOWSHOWING'));
    SELECT f.Film_strCode, f.Film_strTitle, f.Film_strTitleAlt, f.Film_strRating, f.Film_strRatingDescription,
           f.Film_strGenre, f.Film_intDuration, f.Film_dtmOpeningDate, IFNULL(f.Film_strSynopsis, '') AS Film_strSynopsis,
           IFNULL(f.Film_strSynopsisAlt, '') AS Film_strSynopsisAlt, f.Film_strDistributor, f.Film_strURL,
           f.Film_strTrailerURL, f.Film_strFeature, f.HOPK
    FROM tblFilm f
    WHERE f.Film_strStatus = 'A'
      AND (CASE
             WHEN IFNULL(Film_strTitle, '') <> '' THEN f.Film_strTitle = Film_strTitle
             WHEN vMode = 'FEATURE' THEN f.Film_strFeature = 'Y'
             WHEN vMode = 'COMINGSOON' THEN IFNULL(f.Film_dtmOpeningDate, NOW()) > NOW() AND NOT EXISTS (
                  SELECT 1 FROM vwSessionDetail v WHERE v.Movie_HOFilmCode = f.Film_strCode AND v.Session_dtmDate_Time > NOW())
             ELSE EXISTS (
                  SELECT 1 FROM vwSessionDetail v
                  WHERE v.Movie_HOFilmCode = f.Film_strCode AND v.Session_strStatus = 'O' AND v.Session_dtmDate_Time > NOW()
                    AND fnClassAllowed(v.Session_strSalesChannels, ClientClass) = 1)
           END)
    ORDER BY f.Film_dtmOpeningDate, f.Film_strTitle;
END$$

-- DataServices.GetMovieInfoPeople: cast and crew of a film.
DROP PROCEDURE IF EXISTS spGetMovieInfoPeople$$
CREATE PROCEDURE spGetMovieInfoPeople(IN Film_strCode VARCHAR(20))
BEGIN
    SELECT p.Film_strCode, p.Person_strCode, p.Person_strFirstName, p.Person_strLastName,
           p.FPerson_strType, p.FPerson_intSequence
    FROM tblFilmPerson p
    WHERE p.Film_strCode = Film_strCode
    ORDER BY p.FPerson_strType, p.FPerson_intSequence;
END$$

-- DataServices.GetFilmMediaPaths: posters, trailers ... of a film, by title.
DROP PROCEDURE IF EXISTS spGetFilmMediaPaths$$
CREATE PROCEDURE spGetFilmMediaPaths(IN Film_strTitle VARCHAR(200))
BEGIN
    SELECT f.Film_strCode, f.Film_strTitle, m.Media_strType, m.Media_intSequence, m.Media_strPath
    FROM tblFilm f
    JOIN tblFilmMedia m ON m.Film_strCode = f.Film_strCode
    WHERE f.Film_strTitle = Film_strTitle
    ORDER BY m.Media_strType, m.Media_intSequence;
END$$

-- DataServices.GetMoviesHistory (sent as SQL text): every film with its first and last session.
DROP PROCEDURE IF EXISTS spGetMoviesHistory$$
CREATE PROCEDURE spGetMoviesHistory()
BEGIN
    SELECT f.Film_strCode, f.Film_strTitle, f.Film_strTitleAlt, f.Film_strRating, f.Film_dtmOpeningDate, f.HOPK,
           MIN(s.Session_dtmDate_Time) AS Session_dtmFirst, MAX(s.Session_dtmDate_Time) AS Session_dtmLast
    FROM tblFilm f
    LEFT JOIN tblMovie m ON m.Movie_HOFilmCode = f.Film_strCode
    LEFT JOIN tblSessions s ON s.Cinema_strID = m.Cinema_strID AND s.Movie_strID = m.Movie_strID
    GROUP BY f.Film_strCode, f.Film_strTitle, f.Film_strTitleAlt, f.Film_strRating, f.Film_dtmOpeningDate, f.HOPK
    ORDER BY f.Film_strTitle;
END$$

-- =============================================================================================
-- Sessions, showtimes, dates, events
-- =============================================================================================

-- DataServices.GetSessionList: sessions still open for sale (later than now plus the display
-- cut-off) of a cinema and movie, narrowed by operator, client class, event and business date.
DROP PROCEDURE IF EXISTS spGetSessions$$
CREATE PROCEDURE spGetSessions(
    IN Cinema_strID VARCHAR(10), IN Movie_strID VARCHAR(20), IN CinOperator_strCode VARCHAR(10),
    IN BizStartTimeOfDay VARCHAR(10), IN ClientClass VARCHAR(50), IN Event_strCode VARCHAR(20),
    IN BizDate VARCHAR(30), IN SessionDisplayCutOffInMins VARCHAR(10))
BEGIN
    DECLARE vStart INT DEFAULT IFNULL(CAST(NULLIF(BizStartTimeOfDay, '') AS SIGNED), 0);
    DECLARE vCutOff INT DEFAULT IFNULL(CAST(NULLIF(SessionDisplayCutOffInMins, '') AS SIGNED), 0);
    DECLARE vBizDate DATE DEFAULT DATE(NULLIF(BizDate, ''));
    SELECT v.*, DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR) AS Session_dtmBusinessDate
    FROM vwSessionDetail v
    WHERE v.Session_strStatus = 'O'
      AND v.Session_dtmDate_Time > NOW() + INTERVAL vCutOff MINUTE
      AND (IFNULL(Cinema_strID, '') = '' OR v.Cinema_strID = Cinema_strID)
      AND (IFNULL(Movie_strID, '') = '' OR v.Movie_strID = Movie_strID)
      AND (IFNULL(CinOperator_strCode, '') = '' OR v.CinOperator_strCode = CinOperator_strCode)
      AND (IFNULL(Event_strCode, '') = '' OR v.Event_strCode = Event_strCode)
      AND (vBizDate IS NULL OR DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR) = vBizDate)
      AND fnClassAllowed(v.Session_strSalesChannels, ClientClass) = 1
    ORDER BY v.Session_dtmDate_Time, v.Screen_bytNum;
END$$

-- DataServices.GetSessionDetail (and Session.Populate): one session with its movie and screen.
DROP PROCEDURE IF EXISTS spGetSessionDetail$$
CREATE PROCEDURE spGetSessionDetail(IN Cinema_strID VARCHAR(10), IN Session_intID VARCHAR(20))
BEGIN
    SELECT v.*
    FROM vwSessionDetail v
    WHERE v.Cinema_strID = Cinema_strID AND v.Session_intID = Session_intID;
END$$

-- DataServices.GetShowtimeSelectionDetails: the sessions that fit whatever parts of a showtime
-- selection were given (session id, movie, date and time, operator).
DROP PROCEDURE IF EXISTS spGetSessionDetailsFromShowtimeSelection$$
CREATE PROCEDURE spGetSessionDetailsFromShowtimeSelection(
    IN Cinema_strID VARCHAR(10), IN Session_strID VARCHAR(20), IN Movie_strID VARCHAR(20),
    IN Session_dtmDate_Time VARCHAR(30), IN CinOperator_strCode VARCHAR(10))
BEGIN
    SELECT v.*
    FROM vwSessionDetail v
    WHERE v.Cinema_strID = Cinema_strID
      AND (IFNULL(Session_strID, '') = '' OR v.Session_strID = Session_strID)
      AND (IFNULL(Movie_strID, '') = '' OR v.Movie_strID = Movie_strID)
      AND (IFNULL(Session_dtmDate_Time, '') = '' OR v.Session_dtmDate_Time = CAST(Session_dtmDate_Time AS DATETIME))
      AND (IFNULL(CinOperator_strCode, '') = '' OR v.CinOperator_strCode = CinOperator_strCode)
    ORDER BY v.Session_dtmDate_Time;
END$$

-- DataServices.GetSMSSessionData: what a text message about a session says.
DROP PROCEDURE IF EXISTS spGetSMSSessionDetails$$
CREATE PROCEDURE spGetSMSSessionDetails(IN Cinema_strID VARCHAR(10), IN Session_strID VARCHAR(20))
BEGIN
    SELECT v.Cinema_strID, v.Cinema_strName, v.Session_strID, v.Session_dtmDate_Time, v.Movie_strName,
           v.Movie_strRating, v.Screen_bytNum, v.Screen_strName
    FROM vwSessionDetail v
    WHERE v.Cinema_strID = Cinema_strID AND v.Session_strID = Session_strID;
END$$

-- DataServices.GetMovieShowtimes: the showtimes of a cinema for a business day (from
-- BizStartTimeOfDay o'clock to the same hour next day; no date = every day from now on).
-- Session_strAvailable is N for a session starting within the display cut-off or already begun.
-- AllSalesChannels true ignores the client class.  OrderMode (online / offline) does not change
-- which sessions there are.
DROP PROCEDURE IF EXISTS spGetMovieShowtimes$$
CREATE PROCEDURE spGetMovieShowtimes(
    IN Cinema_strID VARCHAR(10), IN BizDate VARCHAR(30), IN BizStartTimeOfDay VARCHAR(10), IN ClientClass VARCHAR(50),
    IN OrderMode VARCHAR(20), IN SessionDisplayCutOffInMins VARCHAR(10), IN AllSalesChannels VARCHAR(10))
BEGIN
    DECLARE vStart INT DEFAULT IFNULL(CAST(NULLIF(BizStartTimeOfDay, '') AS SIGNED), 0);
    DECLARE vCutOff INT DEFAULT IFNULL(CAST(NULLIF(SessionDisplayCutOffInMins, '') AS SIGNED), 0);
    DECLARE vBizDate DATE DEFAULT DATE(NULLIF(BizDate, ''));
    DECLARE vClass VARCHAR(50) DEFAULT IF(fnIsYes(AllSalesChannels) = 1, '', ClientClass);
    SELECT v.*, DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR) AS Session_dtmBusinessDate,
           IF(v.Session_dtmDate_Time > NOW() + INTERVAL vCutOff MINUTE, 'Y', 'N') AS Session_strAvailable
    FROM vwSessionDetail v
    WHERE v.Session_strStatus = 'O'
      AND (IFNULL(Cinema_strID, '') = '' OR v.Cinema_strID = Cinema_strID)
      AND (CASE WHEN vBizDate IS NULL THEN v.Session_dtmDate_Time > NOW()
                ELSE DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR) = vBizDate END)
      AND fnClassAllowed(v.Session_strSalesChannels, vClass) = 1
    ORDER BY v.Movie_intList_Sequence, v.Movie_strName, v.Session_dtmDate_Time;
END$$

-- DataServices.GetDatesWithShowtimes: the business days that still have sessions.
DROP PROCEDURE IF EXISTS spGetDatesWithShowtimes$$
CREATE PROCEDURE spGetDatesWithShowtimes(
    IN StartTimeOfBizDay VARCHAR(10), IN Cinema_strID VARCHAR(10), IN CinOperator_strCode VARCHAR(10), IN Movie_strName VARCHAR(200))
BEGIN
    DECLARE vStart INT DEFAULT IFNULL(CAST(NULLIF(StartTimeOfBizDay, '') AS SIGNED), 0);
    SELECT CAST(DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR) AS DATETIME) AS BizDate,
           DATE_FORMAT(DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR), '%Y%m%d') AS BizDateString,
           COUNT(*) AS Session_intCount
    FROM vwSessionDetail v
    WHERE v.Session_strStatus = 'O' AND v.Session_dtmDate_Time > NOW()
      AND (IFNULL(Cinema_strID, '') = '' OR v.Cinema_strID = Cinema_strID)
      AND (IFNULL(CinOperator_strCode, '') = '' OR v.CinOperator_strCode = CinOperator_strCode)
      AND (IFNULL(Movie_strName, '') = '' OR v.Movie_strName = Movie_strName)
    GROUP BY DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR)
    ORDER BY 1;
END$$

-- DataServices.GetShowtimesForPrint: the printable listing of a cinema, one row per session from
-- today's business day on, by film (list sequence when OrderByFilmSequence is Y), day and time.
-- ShowEventSessions N leaves event sessions out; an event code keeps only that event.
DROP PROCEDURE IF EXISTS spGetShowtimesForPrint$$
CREATE PROCEDURE spGetShowtimesForPrint(
    IN Cinema_strID VARCHAR(10), IN BizStartTimeOfDay VARCHAR(10), IN ClientClass VARCHAR(50),
    IN ShowEventSessions VARCHAR(10), IN Event_strCode VARCHAR(20), IN CinOperator_strCode VARCHAR(10),
    IN OrderByFilmSequence VARCHAR(10))
BEGIN
    DECLARE vStart INT DEFAULT IFNULL(CAST(NULLIF(BizStartTimeOfDay, '') AS SIGNED), 0);
    SELECT v.Cinema_strID, v.Cinema_strName, v.Movie_strID, v.Movie_strName, v.Movie_strName_2, v.Movie_strRating,
           v.Movie_intList_Sequence, v.Session_strID, v.Session_dtmDate_Time, v.Screen_bytNum, v.Screen_strName,
           v.Event_strCode, DATE_FORMAT(DATE(v.Session_dtmDate_Time - INTERVAL vStart HOUR), '%Y%m%d') AS Session_strBusinessDate
    FROM vwSessionDetail v
    WHERE v.Session_strStatus = 'O'
      AND v.Session_dtmDate_Time - INTERVAL vStart HOUR >= CURDATE()
      AND (IFNULL(Cinema_strID, '') = '' OR v.Cinema_strID = Cinema_strID)
      AND (IFNULL(CinOperator_strCode, '') = '' OR v.CinOperator_strCode = CinOperator_strCode)
      AND (IFNULL(ShowEventSessions, 'Y') <> 'N' OR v.Event_strCode IS NULL)
      AND (IFNULL(Event_strCode, '') = '' OR v.Event_strCode = Event_strCode)
      AND fnClassAllowed(v.Session_strSalesChannels, ClientClass) = 1
    ORDER BY IF(fnIsYes(OrderByFilmSequence) = 1, v.Movie_intList_Sequence, 0), v.Movie_strName,
             v.Session_dtmDate_Time;
END$$

-- DataServices.GetEventList: events.  Mode ALL lists every active event; any other mode lists
-- the events that have sessions to come (at the cinema / operator / client class given).
DROP PROCEDURE IF EXISTS spGetEventsList$$
CREATE PROCEDURE spGetEventsList(
    IN Mode VARCHAR(20), IN Cinema_strID VARCHAR(10), IN CinOperator_strCode VARCHAR(10),
    IN ClientClass VARCHAR(50), IN EventCode VARCHAR(20))
BEGIN
    SELECT e.Event_strCode, e.Event_strName, e.Event_strName_2, IFNULL(e.Event_strDescription, '') AS Event_strDescription,
           e.Event_dtmStart, e.Event_dtmEnd, e.Event_intSequence,
           (SELECT MIN(v.Session_dtmDate_Time) FROM vwSessionDetail v
             WHERE v.Event_strCode = e.Event_strCode AND v.Session_strStatus = 'O' AND v.Session_dtmDate_Time > NOW()
               AND (IFNULL(Cinema_strID, '') = '' OR v.Cinema_strID = Cinema_strID)) AS Session_dtmFirst
    FROM tblEvent e
    WHERE e.Event_strStatus = 'A'
      AND (IFNULL(EventCode, '') = '' OR e.Event_strCode = EventCode)
      AND (UPPER(IFNULL(Mode, '')) = 'ALL' OR EXISTS (
            SELECT 1 FROM vwSessionDetail v
            WHERE v.Event_strCode = e.Event_strCode AND v.Session_strStatus = 'O' AND v.Session_dtmDate_Time > NOW()
              AND (IFNULL(Cinema_strID, '') = '' OR v.Cinema_strID = Cinema_strID)
              AND (IFNULL(CinOperator_strCode, '') = '' OR v.CinOperator_strCode = CinOperator_strCode)
              AND fnClassAllowed(v.Session_strSalesChannels, ClientClass) = 1))
    ORDER BY e.Event_intSequence, e.Event_strName;
END$$

-- DataServices.GetEventMovies: the movies with sessions to come in an event.
DROP PROCEDURE IF EXISTS spGetEventMovies$$
CREATE PROCEDURE spGetEventMovies(IN CinemaID VARCHAR(10), IN EventCode VARCHAR(20), IN ClientClass VARCHAR(50))
BEGIN
    SELECT v.Cinema_strID, v.Movie_strID, v.Movie_strName, MIN(v.Movie_strName_2) AS Movie_strName_2,
           MIN(v.Movie_strRating) AS Movie_strRating, MIN(v.Movie_HOFilmCode) AS Movie_HOFilmCode,
           v.Event_strCode, MIN(v.Session_dtmDate_Time) AS Session_dtmFirst, COUNT(*) AS Session_intCount
    FROM vwSessionDetail v
    WHERE v.Event_strCode = EventCode AND v.Session_strStatus = 'O' AND v.Session_dtmDate_Time > NOW()
      AND (IFNULL(CinemaID, '') = '' OR v.Cinema_strID = CinemaID)
      AND fnClassAllowed(v.Session_strSalesChannels, ClientClass) = 1
    GROUP BY v.Cinema_strID, v.Movie_strID, v.Movie_strName, v.Event_strCode
    ORDER BY MIN(v.Movie_intList_Sequence), v.Movie_strName;
END$$

-- DataServices.GetAdvanceBookingDateUtc: until when a session is in its advance booking period
-- for a sales channel (no row: none).
DROP PROCEDURE IF EXISTS spGetAdvanceBookingDate$$
CREATE PROCEDURE spGetAdvanceBookingDate(IN Cinema_strID VARCHAR(10), IN Session_strID VARCHAR(20), IN SalesChl_strShortCode VARCHAR(10))
BEGIN
    SELECT a.SessionSC_dtmAdvanceBookingEndUtc AS AdvanceBookingDateUtc
    FROM tblSessionSalesChannel a
    JOIN tblSessions s ON s.Cinema_strID = a.Cinema_strID AND s.Session_intID = a.Session_intID
    WHERE a.Cinema_strID = Cinema_strID AND s.Session_strID = Session_strID
      AND a.SalesChl_strShortCode = SalesChl_strShortCode;
END$$

-- =============================================================================================
-- Ticket types, packages, barcodes, limits, discounts
-- =============================================================================================

-- The ticket types priced for a session, for a seating area and client class, ordered for
-- display.  pPaidOnly 1 keeps the tickets sold at self-service (Price_strATMAvailable, the
-- caller's OnlyATMAvailable) that are neither redemption nor complimentary tickets, and price 0
-- only when pZeroValue is 1; pChildRule 1 leaves out child tickets where the session admits no
-- children.
DROP PROCEDURE IF EXISTS spListSessionTicketTypes$$
CREATE PROCEDURE spListSessionTicketTypes(
    IN pCinema VARCHAR(10), IN pSession VARCHAR(20), IN pArea VARCHAR(10), IN pClass VARCHAR(50),
    IN pPaidOnly INT, IN pZeroValue INT, IN pChildRule INT)
BEGIN
    SELECT t.*
    FROM vwSessionTicketType t
    WHERE t.Cinema_strID = pCinema AND t.Session_intID = pSession
      AND (IFNULL(pArea, '') = '' OR t.AreaCat_strCode IS NULL OR t.AreaCat_strCode = pArea)
      AND fnClassAllowed(t.Price_strSalesChannels, pClass) = 1
      AND (pPaidOnly = 0 OR (t.Price_strATMAvailable = 'Y' AND t.Price_strRedemption <> 'Y' AND t.Price_strComplimentary <> 'Y'
                             AND (pZeroValue = 1 OR t.Price_intTicket_Price + t.Price_intSurcharge > 0)))
      AND (pChildRule = 0 OR NOT (t.Session_strChildAllowed = 'N' AND t.Price_strChild_Ticket = 'Y'))
    ORDER BY t.Price_intSequence, t.Price_strTicket_Type_Description;
END$$

-- DataServices.GetTicketTypeList: the paid ticket types of a session (no redemption or
-- complimentary tickets; price 0 only with IncludeZeroValueTickets).
DROP PROCEDURE IF EXISTS spGetTicketTypes$$
CREATE PROCEDURE spGetTicketTypes(
    IN Cinema_strID VARCHAR(10), IN Session_intID VARCHAR(20), IN AreaCat_strCode VARCHAR(10),
    IN ClientClass VARCHAR(50), IN IncludeZeroValueTickets VARCHAR(10))
BEGIN
    CALL spListSessionTicketTypes(Cinema_strID, Session_intID, AreaCat_strCode, ClientClass, 1, fnIsYes(IncludeZeroValueTickets), 0);
END$$

-- The same with redemption and complimentary tickets.
DROP PROCEDURE IF EXISTS spGetTicketTypesAll$$
CREATE PROCEDURE spGetTicketTypesAll(
    IN Cinema_strID VARCHAR(10), IN Session_intID VARCHAR(20), IN AreaCat_strCode VARCHAR(10), IN ClientClass VARCHAR(50))
BEGIN
    CALL spListSessionTicketTypes(Cinema_strID, Session_intID, AreaCat_strCode, ClientClass, 0, 1, 0);
END$$

-- The same, without child tickets for a session that children may not attend.
DROP PROCEDURE IF EXISTS spGetTicketTypesAllRestricted$$
CREATE PROCEDURE spGetTicketTypesAllRestricted(
    IN Cinema_strID VARCHAR(10), IN Session_intID VARCHAR(20), IN AreaCat_strCode VARCHAR(10), IN ClientClass VARCHAR(50))
BEGIN
    CALL spListSessionTicketTypes(Cinema_strID, Session_intID, AreaCat_strCode, ClientClass, 0, 1, 1);
END$$

-- DataServices.GetTicketTypeDetail (Tickets.GetTicketTypeData): one ticket type as priced for a
-- session.
DROP PROCEDURE IF EXISTS spGetTicketTypeDetail$$
CREATE PROCEDURE spGetTicketTypeDetail(
    IN Cinema_strID VARCHAR(10), IN Session_intID VARCHAR(20), IN Price_strCode VARCHAR(10), IN ClientClass VARCHAR(50))
BEGIN
    SELECT t.*
    FROM vwSessionTicketType t
    WHERE t.Cinema_strID = Cinema_strID AND t.Session_intID = Session_intID
      AND t.Price_strTicket_Type_Code = Price_strCode
      AND fnClassAllowed(t.Price_strSalesChannels, ClientClass) = 1;
END$$

-- DataServices.GetTicketPackageDetail (Tickets.GetTicketPackageData): the ticket ('T') and
-- concession ('I') lines of a package ticket type priced for the session.
DROP PROCEDURE IF EXISTS spGetTicketPackageDetail$$
CREATE PROCEDURE spGetTicketPackageDetail(IN Cinema_strID VARCHAR(10), IN SessionId VARCHAR(20), IN Price_strCode VARCHAR(10))
BEGIN
    SELECT pp.Cinema_strID, pp.Price_strTicket_Type_Code, pp.PPack_intSequence, pp.PPack_strType, pp.PPack_strCode,
           pp.PPack_intQuantity, pp.PPack_intPriceEach, pp.PPack_intSurcharge, pp.STax_strCode,
           IF(pp.PPack_strType = 'T', pp.PPack_strCode, '') AS TType_strCode,
           IFNULL(tt.TType_strDescription, '') AS Price_strDescription,
           IFNULL(NULLIF(tt.TType_strDescription_2, ''), IFNULL(tt.TType_strDescription, '')) AS Price_strDescriptionAlt,
           IF(pp.PPack_strType = 'I', pp.PPack_strCode, '') AS Item_strItemId,
           IFNULL(i.Item_strDescription, '') AS Item_strItemDescription,
           IFNULL(i.Item_strItemDescriptionAlt, '') AS Item_strItemDescriptionAlt,
           IFNULL(tt.HOPK, IFNULL(i.HOPK, '')) AS HOPK
    FROM tblPricePackage pp
    JOIN vwSessionTicketType p ON p.Cinema_strID = pp.Cinema_strID AND p.Price_strTicket_Type_Code = pp.Price_strTicket_Type_Code
    LEFT JOIN tblTicketType tt ON pp.PPack_strType = 'T' AND tt.Cinema_strID = pp.Cinema_strID AND tt.TType_strCode = pp.PPack_strCode
    LEFT JOIN tblConcessonItems i ON pp.PPack_strType = 'I' AND i.Cinema_strID = pp.Cinema_strID AND i.Item_strID = pp.PPack_strCode
    WHERE pp.Cinema_strID = Cinema_strID AND p.Session_intID = SessionId
      AND pp.Price_strTicket_Type_Code = Price_strCode
    ORDER BY pp.PPack_intSequence;
END$$

-- DataServices.GetTicketBarcodes: the barcodes of a ticket type.
DROP PROCEDURE IF EXISTS spGetTicketBarcodes$$
CREATE PROCEDURE spGetTicketBarcodes(IN Cinema_strID VARCHAR(10), IN TType_strCode VARCHAR(10))
BEGIN
    SELECT b.Cinema_strID, b.TType_strCode, b.TType_strBarcode, b.TTBarcode_dtmValidFrom, b.TTBarcode_dtmValidTo,
           b.TTBarcode_strStatus
    FROM tblTicketTypeBarcode b
    WHERE b.Cinema_strID = Cinema_strID AND b.TType_strCode = TType_strCode
    ORDER BY b.TType_strBarcode;
END$$

-- DataServices.GetTicketTypeFromBarcode: the ticket type that a valid barcode stands for, as
-- priced for the session.
DROP PROCEDURE IF EXISTS spGetTicketTypeFromBarcode$$
CREATE PROCEDURE spGetTicketTypeFromBarcode(
    IN Cinema_strID VARCHAR(10), IN TType_strBarcode VARCHAR(50), IN Session_strID VARCHAR(20), IN ClientClass VARCHAR(50))
BEGIN
    SELECT t.*, b.TType_strBarcode
    FROM tblTicketTypeBarcode b
    JOIN vwSessionTicketType t ON t.Cinema_strID = b.Cinema_strID AND t.Price_strTicket_Type_Code = b.TType_strCode
    WHERE b.Cinema_strID = Cinema_strID AND b.TType_strBarcode = TType_strBarcode AND b.TTBarcode_strStatus = 'A'
      AND (b.TTBarcode_dtmValidFrom IS NULL OR b.TTBarcode_dtmValidFrom <= NOW())
      AND (b.TTBarcode_dtmValidTo IS NULL OR b.TTBarcode_dtmValidTo >= NOW())
      AND t.Session_strID = Session_strID
      AND fnClassAllowed(t.Price_strSalesChannels, ClientClass) = 1;
END$$

-- DataServices.GetTicketTypeLimitOverrides: every ticket limit override.
DROP PROCEDURE IF EXISTS spGetTicketTypeLimits$$
CREATE PROCEDURE spGetTicketTypeLimits()
BEGIN
    SELECT l.Cinema_strID, l.TType_strCode, l.TTLimit_intMinQty, l.TTLimit_intMaxQty, l.TTLimit_strClientClass
    FROM tblTicketTypeLimit l
    ORDER BY l.Cinema_strID, l.TType_strCode;
END$$

-- DataServices.GetTicketDiscounts: the ticket discounts of a cinema.
DROP PROCEDURE IF EXISTS spGetCinemaTicketDiscounts$$
CREATE PROCEDURE spGetCinemaTicketDiscounts(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT d.*, IFNULL(t.TType_strDescription, '') AS TType_strDescription
    FROM tblTicketDiscount d
    LEFT JOIN tblTicketType t ON t.Cinema_strID = d.Cinema_strID AND t.TType_strCode = d.TType_strCode
    WHERE d.Cinema_strID = Cinema_strID
    ORDER BY d.DiscTicket_strRptCode, d.TType_strCode;
END$$

-- DataServices.CheckPaymentPromotionsOnTicket (scalar): how many card ranges of the ticket type
-- hold the card's first six digits (a ticket type without ranges takes any card).
DROP PROCEDURE IF EXISTS spCheckCardRangeForTicketType$$
CREATE PROCEDURE spCheckCardRangeForTicketType(IN CardNumber VARCHAR(20), IN TicketTypeCode VARCHAR(10), IN CinemaId VARCHAR(10))
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tblTicketTypeCardRange r WHERE r.Cinema_strID = CinemaId AND r.TType_strCode = TicketTypeCode) THEN
        SELECT 1 AS RangeCount;
    ELSE
        SELECT COUNT(*) AS RangeCount
        FROM tblTicketTypeCardRange r
        WHERE r.Cinema_strID = CinemaId AND r.TType_strCode = TicketTypeCode
          AND LEFT(CardNumber, 6) BETWEEN r.CardRange_strFrom AND r.CardRange_strTo;
    END IF;
END$$

-- =============================================================================================
-- Concessions and delivery
-- =============================================================================================

-- DataServices.GetConcessionItemList (cached) / GetLoyaltyCardItem: the active concession items
-- of a cinema that the client (workstation) may sell.  The Loyalty_* columns are empty here;
-- GetConcessionItemsList fills them for a member's rewards.
DROP PROCEDURE IF EXISTS spGetConcessionItemList$$
CREATE PROCEDURE spGetConcessionItemList(IN Cinema_strID VARCHAR(10), IN Client_strID VARCHAR(50))
BEGIN
    DECLARE vClass VARCHAR(20) DEFAULT (SELECT cl.Client_strClientClass FROM tblClient cl WHERE cl.Client_strID = Client_strID);
    SELECT i.*,
           CAST(NULL AS INT) AS Loyalty_intMaxQuantity, CAST(NULL AS INT) AS Loyalty_intRecognitionId,
           CAST(NULL AS DECIMAL(18,4)) AS Loyalty_decPointsCost, CAST(NULL AS INT) AS Loyalty_intRecognitionSequence,
           CAST(NULL AS DATETIME) AS Loyalty_dtmRecognitionExpiryDate
    FROM tblConcessonItems i
    WHERE i.Cinema_strID = Cinema_strID AND i.Item_strStatus = 'A'
      AND fnClassAllowed(i.Item_strClientClasses, vClass) = 1
    ORDER BY IFNULL(i.PButton_intID, 2147483647), i.Item_strDescription;
END$$

-- DataServices.GetConcessionItem (Concessions.GetConcessionItemData): one item.
DROP PROCEDURE IF EXISTS spGetConcessionItem$$
CREATE PROCEDURE spGetConcessionItem(IN Cinema_strID VARCHAR(10), IN Item_strID VARCHAR(20), IN Client_strID VARCHAR(50))
BEGIN
    SELECT i.*
    FROM tblConcessonItems i
    WHERE i.Cinema_strID = Cinema_strID AND i.Item_strID = Item_strID;
END$$

-- DataServices.GetConcessionItemDetail: one item, then its alternates.
DROP PROCEDURE IF EXISTS spGetConcessionItemDetail$$
CREATE PROCEDURE spGetConcessionItemDetail(IN Cinema_strID VARCHAR(10), IN Item_strID VARCHAR(20), IN Client_strID VARCHAR(50))
BEGIN
    SELECT i.*
    FROM tblConcessonItems i
    WHERE i.Cinema_strID = Cinema_strID AND i.Item_strID = Item_strID;
    SELECT a.ItemAlt_strID, a.ItemAlt_strAlternateID, a.ItemAlt_intSequence, i.Item_strDescription,
           i.Item_strItemDescriptionAlt, i.Item_intPrice
    FROM tblConcessionItemAlternates a
    JOIN tblConcessonItems i ON i.Cinema_strID = a.Cinema_strID AND i.Item_strID = a.ItemAlt_strAlternateID
    WHERE a.Cinema_strID = Cinema_strID AND a.ItemAlt_strID = Item_strID
    ORDER BY a.ItemAlt_intSequence;
END$$

-- DataServices.GetDeliveryMethods: the active delivery methods of a cinema (and of every cinema).
DROP PROCEDURE IF EXISTS spGetDeliveryMethods$$
CREATE PROCEDURE spGetDeliveryMethods(IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT d.*
    FROM tblDeliveryMethod d
    WHERE d.Cinema_strID IN (Cinema_strID, '-') AND d.DelMethod_strStatus = 'A'
    ORDER BY d.DelMethod_intSequence, d.DelMethod_strCode;
END$$

-- =============================================================================================
-- Promotions and payment types
-- =============================================================================================

-- DataServices.GetPromotionDetails: a promotion running at CurrentDateTime for the cinema and
-- operator, one row per item of it.
DROP PROCEDURE IF EXISTS spGetPromotionDetails$$
CREATE PROCEDURE spGetPromotionDetails(
    IN Cinema_strID VARCHAR(10), IN CinOperator_strCode VARCHAR(10), IN PromotionH_strPromCode VARCHAR(20), IN CurrentDateTime VARCHAR(30))
BEGIN
    DECLARE vNow DATETIME DEFAULT IFNULL(CAST(NULLIF(CurrentDateTime, '') AS DATETIME), NOW());
    SELECT h.PromotionH_intID, h.PromotionH_strPromCode, h.Cinema_strID, h.CinOperator_strCode,
           h.PromotionH_strDescription, h.PromotionH_strDescription_2, h.PromotionH_dtmStart, h.PromotionH_dtmEnd,
           i.PromotionI_intSequence, i.PromotionI_strType, i.PromotionI_strCode, i.PromotionI_intQuantity,
           i.PromotionI_intPriceInCents,
           COALESCE(tt.TType_strDescription, ci.Item_strDescription, '') AS PromotionI_strDescription
    FROM tblPromotionHeader h
    LEFT JOIN tblPromotionItem i ON i.PromotionH_intID = h.PromotionH_intID
    LEFT JOIN tblTicketType tt ON i.PromotionI_strType = 'T' AND tt.Cinema_strID = Cinema_strID AND tt.TType_strCode = i.PromotionI_strCode
    LEFT JOIN tblConcessonItems ci ON i.PromotionI_strType = 'I' AND ci.Cinema_strID = Cinema_strID AND ci.Item_strID = i.PromotionI_strCode
    WHERE h.PromotionH_strPromCode = PromotionH_strPromCode AND h.PromotionH_strStatus = 'A'
      AND vNow BETWEEN h.PromotionH_dtmStart AND h.PromotionH_dtmEnd
      AND (h.Cinema_strID IS NULL OR h.Cinema_strID = Cinema_strID)
      AND (h.CinOperator_strCode IS NULL OR IFNULL(CinOperator_strCode, '') = '' OR h.CinOperator_strCode = CinOperator_strCode)
    ORDER BY h.PromotionH_intID, i.PromotionI_intSequence;
END$$

-- DataServices.HasActivePromotions (scalar): how many promotions run at the cinema now.
DROP PROCEDURE IF EXISTS spGetNumActivePromotions$$
CREATE PROCEDURE spGetNumActivePromotions(IN Cinema_strID VARCHAR(10), IN CurrentDateTime VARCHAR(30))
BEGIN
    DECLARE vNow DATETIME DEFAULT IFNULL(CAST(NULLIF(CurrentDateTime, '') AS DATETIME), NOW());
    SELECT COUNT(*) AS PromotionCount
    FROM tblPromotionHeader h
    WHERE h.PromotionH_strStatus = 'A' AND vNow BETWEEN h.PromotionH_dtmStart AND h.PromotionH_dtmEnd
      AND (h.Cinema_strID IS NULL OR h.Cinema_strID = Cinema_strID);
END$$

-- DataServices.GetPromotionItemCount (scalar): how many items the running promotion holds.
DROP PROCEDURE IF EXISTS spGetPromotionItemCount$$
CREATE PROCEDURE spGetPromotionItemCount(
    IN Cinema_strID VARCHAR(10), IN CinOperator_strCode VARCHAR(10), IN PromotionH_strPromCode VARCHAR(20), IN CurrentDateTime VARCHAR(30))
BEGIN
    DECLARE vNow DATETIME DEFAULT IFNULL(CAST(NULLIF(CurrentDateTime, '') AS DATETIME), NOW());
    SELECT COUNT(i.PromotionI_intSequence) AS ItemCount
    FROM tblPromotionHeader h
    JOIN tblPromotionItem i ON i.PromotionH_intID = h.PromotionH_intID
    WHERE h.PromotionH_strPromCode = PromotionH_strPromCode AND h.PromotionH_strStatus = 'A'
      AND vNow BETWEEN h.PromotionH_dtmStart AND h.PromotionH_dtmEnd
      AND (h.Cinema_strID IS NULL OR h.Cinema_strID = Cinema_strID)
      AND (h.CinOperator_strCode IS NULL OR IFNULL(CinOperator_strCode, '') = '' OR h.CinOperator_strCode = CinOperator_strCode);
END$$

-- DataServices.GetPayTypeBankService: the bank service of a card type (the cinema's own row
-- before the all-cinemas row '-').
DROP PROCEDURE IF EXISTS spGetPayTypeBankService$$
CREATE PROCEDURE spGetPayTypeBankService(IN WebPay_strCardType VARCHAR(20), IN Cinema_strID VARCHAR(10))
BEGIN
    SELECT w.*
    FROM tblWebPaymentConfig w
    WHERE w.WebPay_strCardType = WebPay_strCardType AND w.WebPay_strStatus = 'A'
      AND w.Cinema_strID IN (IFNULL(NULLIF(Cinema_strID, ''), '-'), '-')
    ORDER BY (w.Cinema_strID = '-'), w.WebPay_intPaymentSequence
    LIMIT 1;
END$$

-- DataServices.GetPayTypeServiceSettings: the settings (name, value) of a bank service for a card
-- type; a setting of the cinema or the card type wins over the one for all ('-').
DROP PROCEDURE IF EXISTS spGetPayTypeServiceSettings$$
CREATE PROCEDURE spGetPayTypeServiceSettings(IN WebPay_strCardType VARCHAR(20), IN WebPay_strBankService VARCHAR(50), IN Cinema_strID VARCHAR(10))
BEGIN
    DECLARE vCinema VARCHAR(10) DEFAULT IFNULL(NULLIF(Cinema_strID, ''), '-');
    SELECT x.WebPay_strBankService, x.WebPaySS_strName, x.WebPaySS_strValue, x.Cinema_strID, x.WebPay_strCardType
    FROM (SELECT s.*, ROW_NUMBER() OVER (PARTITION BY s.WebPaySS_strName
                                         ORDER BY (s.Cinema_strID = '-'), (s.WebPay_strCardType = '-')) AS rn
          FROM tblWebPaymentServiceSetting s
          WHERE s.WebPay_strBankService = WebPay_strBankService
            AND s.Cinema_strID IN (vCinema, '-')
            AND s.WebPay_strCardType IN (IFNULL(WebPay_strCardType, '-'), '-')) x
    WHERE x.rn = 1
    ORDER BY x.WebPaySS_strName;
END$$

-- =============================================================================================
-- Web members, loyalty links, activations, email-change verification
-- =============================================================================================

-- DataServices.CreateMember: adds a member (not yet activated) and hands back its new id and
-- the number of rows added.
DROP PROCEDURE IF EXISTS spCreateMember$$
CREATE PROCEDURE spCreateMember(
    INOUT RowCount INT, INOUT Members_strMSCSSID VARCHAR(32),
    IN Members_strEmailAddress VARCHAR(100), IN Members_strPassword VARCHAR(100),
    IN Members_strFirstName VARCHAR(50), IN Members_strLastName VARCHAR(50), IN Members_dtmDateOfBirth DATETIME,
    IN Members_strSex VARCHAR(1), IN Members_strPostalAddress1 VARCHAR(100), IN Members_strPostalAddress2 VARCHAR(100),
    IN Members_strPostalAddress3 VARCHAR(100), IN Members_strPhoneNumber VARCHAR(30), IN Members_strMobilePhoneNumber VARCHAR(30),
    IN Members_strFilmGenrePreference VARCHAR(100))
BEGIN
    DECLARE vID VARCHAR(32) DEFAULT UPPER(REPLACE(UUID(), '-', ''));
    SET RowCount = 0;
    IF NOT EXISTS (SELECT 1 FROM tblMembers m WHERE m.Members_strEmailAddress = Members_strEmailAddress) THEN
        INSERT INTO tblMembers (Members_strMSCSSID, Members_strEmailAddress, Members_strPassword, Members_strFirstName,
            Members_strLastName, Members_dtmDateOfBirth, Members_strSex, Members_strPostalAddress1, Members_strPostalAddress2,
            Members_strPostalAddress3, Members_strPhoneNumber, Members_strMobilePhoneNumber, Members_strFilmGenrePreference,
            Members_intMembershipEnabled)
        VALUES (vID, Members_strEmailAddress, IFNULL(Members_strPassword, ''), IFNULL(Members_strFirstName, ''),
            IFNULL(Members_strLastName, ''), Members_dtmDateOfBirth, IFNULL(Members_strSex, ''), IFNULL(Members_strPostalAddress1, ''),
            IFNULL(Members_strPostalAddress2, ''), IFNULL(Members_strPostalAddress3, ''), IFNULL(Members_strPhoneNumber, ''),
            IFNULL(Members_strMobilePhoneNumber, ''), IFNULL(Members_strFilmGenrePreference, ''), 0);
        SET RowCount = ROW_COUNT();
        SET Members_strMSCSSID = vID;
    END IF;
END$$

-- DataServices.UpdateMember: changes the fields given (NULL = keep) of a member; the UPDATE is the
-- last statement, so the call reports the rows it matched.
DROP PROCEDURE IF EXISTS spUpdateCustomer$$
CREATE PROCEDURE spUpdateCustomer(
    IN CUST_ID VARCHAR(32), IN CUST_EMAIL VARCHAR(100), IN `PASSWORD` VARCHAR(100), IN CUST_FNAME VARCHAR(50),
    IN CUST_LNAME VARCHAR(50), IN DOB DATETIME, IN SEX VARCHAR(1), IN CUST_POST1 VARCHAR(100), IN CUST_POST2 VARCHAR(100),
    IN CUST_POST3 VARCHAR(100), IN CUST_PHONE VARCHAR(30), IN CUST_MOBILE VARCHAR(30), IN FILM_GENRE_PREFERENCE VARCHAR(100),
    IN CUST_COMMENT VARCHAR(500), IN EMAIL_NEWSLETTER_ENABLED INT, IN MEMBERSHIP_ENABLED INT, IN CUST_PHONE_AREA VARCHAR(10),
    IN CUST_POSTAL_AREA VARCHAR(20), IN CUST_MEMBER_NO VARCHAR(30), IN CUST_LOYALTY_MATCHED VARCHAR(1),
    IN CUST_LOYALTY_CARD_NO VARCHAR(30))
BEGIN
    UPDATE tblMembers m
    SET m.Members_strEmailAddress = IFNULL(CUST_EMAIL, m.Members_strEmailAddress),
        m.Members_strPassword = IFNULL(`PASSWORD`, m.Members_strPassword),
        m.Members_strFirstName = IFNULL(CUST_FNAME, m.Members_strFirstName),
        m.Members_strLastName = IFNULL(CUST_LNAME, m.Members_strLastName),
        m.Members_dtmDateOfBirth = IFNULL(DOB, m.Members_dtmDateOfBirth),
        m.Members_strSex = IFNULL(SEX, m.Members_strSex),
        m.Members_strPostalAddress1 = IFNULL(CUST_POST1, m.Members_strPostalAddress1),
        m.Members_strPostalAddress2 = IFNULL(CUST_POST2, m.Members_strPostalAddress2),
        m.Members_strPostalAddress3 = IFNULL(CUST_POST3, m.Members_strPostalAddress3),
        m.Members_strPhoneNumber = IFNULL(CUST_PHONE, m.Members_strPhoneNumber),
        m.Members_strMobilePhoneNumber = IFNULL(CUST_MOBILE, m.Members_strMobilePhoneNumber),
        m.Members_strFilmGenrePreference = IFNULL(FILM_GENRE_PREFERENCE, m.Members_strFilmGenrePreference),
        m.Members_strComment = IFNULL(CUST_COMMENT, m.Members_strComment),
        m.Members_intEmailNewsletterEnabled = IFNULL(EMAIL_NEWSLETTER_ENABLED, m.Members_intEmailNewsletterEnabled),
        m.Members_intMembershipEnabled = IFNULL(MEMBERSHIP_ENABLED, m.Members_intMembershipEnabled),
        m.Members_strPhoneArea = IFNULL(CUST_PHONE_AREA, m.Members_strPhoneArea),
        m.Members_strPostalArea = IFNULL(CUST_POSTAL_AREA, m.Members_strPostalArea),
        m.Members_strLoyaltyMemberNo = IFNULL(CUST_MEMBER_NO, m.Members_strLoyaltyMemberNo),
        m.Members_strLoyaltyMatched = IFNULL(CUST_LOYALTY_MATCHED, m.Members_strLoyaltyMatched),
        m.Members_strLoyaltyCardNo = IFNULL(CUST_LOYALTY_CARD_NO, m.Members_strLoyaltyCardNo),
        m.Members_dtmModified = NOW()
    WHERE m.Members_strMSCSSID = CUST_ID;
END$$

-- DataServices.GetMember: the member with this email address and password.
DROP PROCEDURE IF EXISTS spGetMember$$
CREATE PROCEDURE spGetMember(IN Members_strEmailAddress VARCHAR(100), IN Members_strPassword VARCHAR(100))
BEGIN
    SELECT m.*
    FROM tblMembers m
    WHERE m.Members_strEmailAddress = Members_strEmailAddress AND m.Members_strPassword = BINARY Members_strPassword;
END$$

-- DataServices.GetMemberByEmail.
DROP PROCEDURE IF EXISTS spGetMemberByEmail$$
CREATE PROCEDURE spGetMemberByEmail(IN Members_strEmailAddress VARCHAR(100))
BEGIN
    SELECT m.*
    FROM tblMembers m
    WHERE m.Members_strEmailAddress = Members_strEmailAddress;
END$$

-- DataServices.MemberActivation: activates a member; returns the number of members activated.
DROP PROCEDURE IF EXISTS spMemberActivation$$
CREATE PROCEDURE spMemberActivation(IN Members_strMSCSSID VARCHAR(32), OUT RETURN_VALUE INT)
BEGIN
    SELECT COUNT(*) INTO RETURN_VALUE FROM tblMembers m WHERE m.Members_strMSCSSID = Members_strMSCSSID;
    UPDATE tblMembers m
    SET m.Members_intMembershipEnabled = 1, m.Members_dtmActivated = IFNULL(m.Members_dtmActivated, NOW())
    WHERE m.Members_strMSCSSID = Members_strMSCSSID;
END$$

-- DataServices.CreateMemberLoyaltyLink: links a loyalty membership number to one web member.
DROP PROCEDURE IF EXISTS spCreateMemberLoyaltyLink$$
CREATE PROCEDURE spCreateMemberLoyaltyLink(IN MemberLoyaltyLink_strLoyaltyMembershipNo VARCHAR(30), IN Members_strMSCSSID VARCHAR(32))
BEGIN
    DELETE FROM tblMemberLoyaltyLink WHERE MemberLoyaltyLink_strLoyaltyMembershipNo = MemberLoyaltyLink_strLoyaltyMembershipNo;
    INSERT INTO tblMemberLoyaltyLink (MemberLoyaltyLink_strLoyaltyMembershipNo, Members_strMSCSSID)
    VALUES (MemberLoyaltyLink_strLoyaltyMembershipNo, TRIM(Members_strMSCSSID));
END$$

-- DataServices.GetMemberLoyaltyLink: the web member linked to a loyalty membership number.
DROP PROCEDURE IF EXISTS spGetMemberLoyaltyLink$$
CREATE PROCEDURE spGetMemberLoyaltyLink(IN MemberLoyaltyLink_strLoyaltyMembershipNo VARCHAR(30))
BEGIN
    SELECT l.MemberLoyaltyLink_strLoyaltyMembershipNo, l.Members_strMSCSSID, l.MemberLoyaltyLink_dtmCreated,
           m.Members_strEmailAddress
    FROM tblMemberLoyaltyLink l
    LEFT JOIN tblMembers m ON m.Members_strMSCSSID = l.Members_strMSCSSID
    WHERE l.MemberLoyaltyLink_strLoyaltyMembershipNo = MemberLoyaltyLink_strLoyaltyMembershipNo;
END$$

-- DataServices.CreateLoyaltyMemberActivation: records an activation (link) for a loyalty member.
DROP PROCEDURE IF EXISTS spCreateLoyaltyMemberActivation$$
CREATE PROCEDURE spCreateLoyaltyMemberActivation(
    IN LoyaltyMemberActivation_strLoyaltyMembershipNo VARCHAR(30), IN LoyaltyMemberActivation_intActivated INT,
    IN LoyaltyMemberActivation_strActivationCode VARCHAR(500))
BEGIN
    INSERT INTO tblLoyaltyMemberActivation (LoyaltyMemberActivation_strLoyaltyMembershipNo, LoyaltyMemberActivation_intActivated,
        LoyaltyMemberActivation_strActivationCode, LoyaltyMemberActivation_dtmActivated)
    VALUES (LoyaltyMemberActivation_strLoyaltyMembershipNo, IFNULL(LoyaltyMemberActivation_intActivated, 0),
        LoyaltyMemberActivation_strActivationCode, IF(IFNULL(LoyaltyMemberActivation_intActivated, 0) = 1, NOW(), NULL));
END$$

-- DataServices.GetLoyaltyMemberActivation: the activations of a loyalty member, newest first.
DROP PROCEDURE IF EXISTS spGetLoyaltyMemberActivation$$
CREATE PROCEDURE spGetLoyaltyMemberActivation(IN LoyaltyMemberActivation_strLoyaltyMembershipNo VARCHAR(30))
BEGIN
    SELECT a.*
    FROM tblLoyaltyMemberActivation a
    WHERE a.LoyaltyMemberActivation_strLoyaltyMembershipNo = LoyaltyMemberActivation_strLoyaltyMembershipNo
    ORDER BY a.LoyaltyMemberActivation_intID DESC;
END$$

-- DataServices.LoyaltyMemberActivation: sets the activated flag of a loyalty member.
DROP PROCEDURE IF EXISTS spLoyaltyMemberActivation$$
CREATE PROCEDURE spLoyaltyMemberActivation(IN LoyaltyMemberActivation_strLoyaltyMembershipNo VARCHAR(30), IN LoyaltyMemberActivation_intActivated INT)
BEGIN
    UPDATE tblLoyaltyMemberActivation a
    SET a.LoyaltyMemberActivation_intActivated = IFNULL(LoyaltyMemberActivation_intActivated, 0),
        a.LoyaltyMemberActivation_dtmActivated = IF(IFNULL(LoyaltyMemberActivation_intActivated, 0) = 1, NOW(), NULL)
    WHERE a.LoyaltyMemberActivation_strLoyaltyMembershipNo = LoyaltyMemberActivation_strLoyaltyMembershipNo;
END$$

-- DataServices.CreateLoyaltyMemberEmailChangeVerification: records a requested change of email.
DROP PROCEDURE IF EXISTS spCreateLoyaltyEmailChangeVerification$$
CREATE PROCEDURE spCreateLoyaltyEmailChangeVerification(
    IN LoyaltyMemberEmailChange_strLoyaltyMembershipNo VARCHAR(30), IN LoyaltyMemberEmailChange_strNewEmailAddress VARCHAR(100),
    IN LoyaltyMemberEmailChange_intVerified INT, IN LoyaltyMemberEmailChange_strVerificationCode VARCHAR(500))
BEGIN
    INSERT INTO tblLoyaltyMemberEmailChange (LoyaltyMemberEmailChange_strLoyaltyMembershipNo, LoyaltyMemberEmailChange_strNewEmailAddress,
        LoyaltyMemberEmailChange_intVerified, LoyaltyMemberEmailChange_strVerificationCode)
    VALUES (LoyaltyMemberEmailChange_strLoyaltyMembershipNo, LoyaltyMemberEmailChange_strNewEmailAddress,
        IFNULL(LoyaltyMemberEmailChange_intVerified, 0), LoyaltyMemberEmailChange_strVerificationCode);
END$$

-- DataServices.GetLoyaltyMemberEmailChangeVerification: the change requests of a member, newest
-- first.
DROP PROCEDURE IF EXISTS spGetLoyaltyEmailChangeVerification$$
CREATE PROCEDURE spGetLoyaltyEmailChangeVerification(IN LoyaltyMemberEmailChange_strLoyaltyMembershipNo VARCHAR(30))
BEGIN
    SELECT e.*
    FROM tblLoyaltyMemberEmailChange e
    WHERE e.LoyaltyMemberEmailChange_strLoyaltyMembershipNo = LoyaltyMemberEmailChange_strLoyaltyMembershipNo
    ORDER BY e.LoyaltyMemberEmailChange_intID DESC;
END$$

-- DataServices.LoyaltyEmailChangeVerification: marks a member's request for an address verified
-- (or not) and sets its time of request.
DROP PROCEDURE IF EXISTS spLoyaltyEmailChangeVerification$$
CREATE PROCEDURE spLoyaltyEmailChangeVerification(
    IN LoyaltyMemberEmailChange_strLoyaltyMembershipNo VARCHAR(30), IN LoyaltyMemberEmailChange_strNewEmailAddress VARCHAR(100),
    IN LoyaltyMemberEmailChange_dtmTimeOfRequest DATETIME, IN LoyaltyMemberEmailChange_intVerified INT)
BEGIN
    UPDATE tblLoyaltyMemberEmailChange e
    SET e.LoyaltyMemberEmailChange_intVerified = IFNULL(LoyaltyMemberEmailChange_intVerified, 0),
        e.LoyaltyMemberEmailChange_dtmTimeOfRequest = IFNULL(LoyaltyMemberEmailChange_dtmTimeOfRequest, NOW())
    WHERE e.LoyaltyMemberEmailChange_strLoyaltyMembershipNo = LoyaltyMemberEmailChange_strLoyaltyMembershipNo
      AND e.LoyaltyMemberEmailChange_strNewEmailAddress = LoyaltyMemberEmailChange_strNewEmailAddress;
END$$

-- =============================================================================================
-- Workstations (clients), mobiles
-- =============================================================================================

-- DataServices.GetClientList: clients by id and/or description (empty = any).
DROP PROCEDURE IF EXISTS spGetWorkstation$$
CREATE PROCEDURE spGetWorkstation(IN Client_strID VARCHAR(50), IN Client_strDescription VARCHAR(200))
BEGIN
    SELECT c.*
    FROM tblClient c
    WHERE (IFNULL(Client_strID, '') = '' OR c.Client_strID = Client_strID)
      AND (IFNULL(Client_strDescription, '') = '' OR c.Client_strDescription = Client_strDescription)
    ORDER BY c.Client_strID;
END$$

-- DataServices.CreateClient: adds a client; RowCount = rows added.
DROP PROCEDURE IF EXISTS spCreateClient$$
CREATE PROCEDURE spCreateClient(
    INOUT RowCount INT, IN Client_strId VARCHAR(50), IN Workstation_strCode VARCHAR(50), IN Client_strDescription VARCHAR(200),
    IN Client_strSalesChannel VARCHAR(20), IN Client_strClientClass VARCHAR(20))
BEGIN
    SET RowCount = 0;
    IF NOT EXISTS (SELECT 1 FROM tblClient c WHERE c.Client_strID = Client_strId) THEN
        INSERT INTO tblClient (Client_strID, Workstation_strCode, Client_strDescription, Client_strSalesChannel, Client_strClientClass, Client_strStatus)
        VALUES (Client_strId, Workstation_strCode, IFNULL(Client_strDescription, ''), IFNULL(Client_strSalesChannel, ''),
                IFNULL(Client_strClientClass, ''), 'A');
        SET RowCount = ROW_COUNT();
    END IF;
END$$

-- DataServices.UpdateClient: changes the fields given (NULL = keep) of a client; the UPDATE is
-- the last statement, so the call reports the rows it matched.
DROP PROCEDURE IF EXISTS spUpdateClient$$
CREATE PROCEDURE spUpdateClient(
    IN Client_strId VARCHAR(50), IN Workstation_strCode VARCHAR(50), IN Client_strDescription VARCHAR(200),
    IN Client_strSalesChannel VARCHAR(20), IN Client_strClientClass VARCHAR(20), IN Client_strStatus VARCHAR(1),
    IN Client_strConfigXml LONGTEXT)
BEGIN
    UPDATE tblClient c
    SET c.Workstation_strCode = IFNULL(Workstation_strCode, c.Workstation_strCode),
        c.Client_strDescription = IFNULL(Client_strDescription, c.Client_strDescription),
        c.Client_strSalesChannel = IFNULL(Client_strSalesChannel, c.Client_strSalesChannel),
        c.Client_strClientClass = IFNULL(Client_strClientClass, c.Client_strClientClass),
        c.Client_strStatus = IFNULL(Client_strStatus, c.Client_strStatus),
        c.Client_strConfigXml = IFNULL(Client_strConfigXml, c.Client_strConfigXml),
        c.Client_dtmModified = NOW()
    WHERE c.Client_strID = Client_strId;
END$$

-- DataServices.GetMobileList: the mobiles of a make (empty = all).
DROP PROCEDURE IF EXISTS spGetMobileList$$
CREATE PROCEDURE spGetMobileList(IN Mobile_strMake VARCHAR(50))
BEGIN
    SELECT m.*
    FROM tblMobile m
    WHERE IFNULL(Mobile_strMake, '') = '' OR m.Mobile_strMake = Mobile_strMake
    ORDER BY m.Mobile_strMake, m.Mobile_strModel;
END$$


-- =============================================================================================
-- Order history: bookings, confirmations, transaction searches (tables of 10_orders_tables.sql)
-- Several of these pick a set of OrderH_intID into the temporary table tmpOrderH and then list
-- it with the shared procedures below.
-- =============================================================================================

-- Starts an empty tmpOrderH (the orders a search picked).
DROP PROCEDURE IF EXISTS spStartOrderHPick$$
CREATE PROCEDURE spStartOrderHPick()
BEGIN
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
    CREATE TEMPORARY TABLE tmpOrderH (OrderH_intID INT NOT NULL PRIMARY KEY);
END$$

-- Lists the orders held in tmpOrderH as the four tables that Order.GetBookings reads: orders,
-- payments, tickets, concessions (each row carries OrderH_intID).  Status columns: CancelledStatus
-- 'Y'/'N'; CollectedStatus / RefundedStatus 'BD' for an item booked and since deleted (refunded).
DROP PROCEDURE IF EXISTS spListOrderHistory$$
CREATE PROCEDURE spListOrderHistory()
BEGIN
    SELECT h.OrderH_intID, h.OrderH_strUserId, h.OrderH_dtmInitiated, IFNULL(h.OrderH_strCalrevelBookingId, '') AS OrderH_strCalrevelBookingId,
           h.OrderH_intCalrevelBookingNumber, h.OrderH_strBookingRef, h.OrderH_strCinemaId,
           IFNULL(c.Cinema_strName, '') AS Cinema_strName, IFNULL(c.Cinema_strName_2, '') AS Cinema_strName_2,
           h.OrderH_strClientId, h.OrderH_strEmail, h.OrderH_strFirstName, h.OrderH_strLastName,
           IF(h.OrderH_strPaid = 'Y', 1, 0) AS OrderH_strPaid, h.OrderH_strCard, h.OrderH_strCustomMemberCode,
           h.OrderH_strCustomerId, IFNULL(h.OrderH_strLoyaltyMemberId, '') AS OrderH_strLoyaltyMemberId, h.OrderH_strPhone,
           h.OrderH_intOrderValueinCents, h.OrderH_intTicketValueinCents, h.OrderH_intConcValueinCents,
           h.OrderH_intBFeeValueinCents, IFNULL(h.OrderH_intRefundValueinCents, 0) AS OrderH_intRefundValueinCents,
           h.OrderH_intCalrevelTransNumber, h.OrderH_strPickupComments, h.OrderH_strPickupName,
           IFNULL(h.OrderH_strClientClass, '') AS OrderH_strClientClass,
           IF(h.OrderH_strCancelled = 'Y', 'Y', 'N') AS CancelledStatus
    FROM tmpOrderH x
    JOIN tblOrderHistory h ON h.OrderH_intID = x.OrderH_intID
    LEFT JOIN tblCinema c ON c.Cinema_strID = h.OrderH_strCinemaId
    ORDER BY h.OrderH_dtmInitiated DESC, h.OrderH_intID DESC;

    SELECT p.OrderH_intID, p.OrderPH_intPaymentID, IFNULL(p.PayType_strType, '') AS PayType_strType,
           p.OrderPH_strTransactionRef, p.OrderPH_intAmount, p.OrderPH_intBilledAmount, p.OrderPH_strNameOnCard,
           p.OrderPH_strCardType, p.OrderPH_strCard, p.OrderPH_strTenderCategory, p.OrderPH_strExpiryYear,
           p.OrderPH_strExpiryMonth, p.OrderPH_dtmProcessed, IFNULL(p.OrderPH_strPaymentStatus, '') AS OrderPH_strPaymentStatus
    FROM tmpOrderH x
    JOIN tblOrderPaymentHistory p ON p.OrderH_intID = x.OrderH_intID
    ORDER BY p.OrderH_intID, IFNULL(p.OrderPH_intPaymentSequence, 0), p.OrderPH_intPaymentID;

    SELECT t.OrderH_intID, t.OrderTH_intTicketId, t.OrderTH_intSessionId, t.Price_strCode, t.Price_strDescription,
           t.Price_strDescriptionAlt, t.OrderTH_strMovieName, IFNULL(t.OrderTH_strMovieNameAlt, t.OrderTH_strMovieName) AS OrderTH_strMovieNameAlt,
           t.OrderTH_intTicketPriceInCents,
           COALESCE(t.OrderTH_dtmSessionDateTime, s.Session_dtmDate_Time, h.OrderH_dtmInitiated) AS OrderTH_dtmSessionDateTime,
           t.OrderTH_intSequence, t.OrderTH_strSeatRowId, t.OrderTH_strSeatNum, t.OrderTH_intPackageGroupNo,
           t.OrderTH_strParentTTypeCode, t.OrderTH_strStatus, IFNULL(t.OrderTH_strScreenName, '') AS OrderTH_strScreenName,
           CAST(NULL AS CHAR(2)) AS CollectedStatus,
           IF(t.OrderTH_strStatus = 'BD', 'BD', '') AS RefundedStatus
    FROM tmpOrderH x
    JOIN tblOrderHistory h ON h.OrderH_intID = x.OrderH_intID
    JOIN tblOrderTicketHistory t ON t.OrderH_intID = h.OrderH_intID
    LEFT JOIN tblSessions s ON s.Cinema_strID = h.OrderH_strCinemaId AND s.Session_intID = t.OrderTH_intSessionId
    ORDER BY t.OrderH_intID, t.OrderTH_intSequence, t.OrderTH_intTicketId;

    SELECT i.OrderH_intID, i.OrderIH_intInventoryId, i.Item_strItemId, i.Item_strItemDescription, i.Item_strItemDescriptionAlt,
           IF(IFNULL(ci.Item_strBookingFee, 'N') = 'Y', 1, 0) AS IsBookingFee,
           i.OrderIH_intPriceInCents, i.OrderIH_intQty, IFNULL(i.OrderIH_strPurchaseType, '') AS OrderIH_strPurchaseType,
           IFNULL((SELECT MIN(d.OrderDH_strDeliveryName) FROM tblOrderDeliveryHistory d
                    WHERE d.OrderH_intID = i.OrderH_intID
                      AND (i.OrderIH_strDeliveryCode IS NULL OR d.OrderDH_strDeliveryCode = i.OrderIH_strDeliveryCode)), '') AS OrderDH_strDeliveryName,
           (SELECT SUM(r.RefundIH_intQty) FROM tblRefundHistory rh
              JOIN tblRefundInventoryHistory r ON r.RefundH_intID = rh.RefundH_intID
             WHERE rh.RefundH_strCinemaId = h.OrderH_strCinemaId AND rh.RefundH_intCalrevelBookingNumber = h.OrderH_intCalrevelBookingNumber
               AND h.OrderH_intCalrevelBookingNumber <> 0 AND r.Item_strItemId = i.Item_strItemId) AS QuantityRefunded,
           i.OrderIH_intSequence, i.OrderIH_intPackageGroupNo, i.OrderIH_strStatus,
           i.OrderIH_intItemSequence, i.OrderIH_strShippingCode,
           CAST(NULL AS CHAR(1)) AS DM_strElectronic, CAST(NULL AS CHAR(1)) AS DM_strPickup,
           CAST(NULL AS CHAR(2)) AS CollectedStatus,
           IF(i.OrderIH_strStatus = 'BD', 'BD', '') AS RefundedStatus
    FROM tmpOrderH x
    JOIN tblOrderHistory h ON h.OrderH_intID = x.OrderH_intID
    JOIN tblOrderInventoryHistory i ON i.OrderH_intID = h.OrderH_intID
    LEFT JOIN tblConcessonItems ci ON ci.Cinema_strID = h.OrderH_strCinemaId AND ci.Item_strID = i.Item_strItemId
    ORDER BY i.OrderH_intID, i.OrderIH_intSequence, i.OrderIH_intInventoryId;
END$$

-- DataServices.GetBookings (Order.GetBookings): the order history rows that fit every filter
-- given (NULL = no filter), as the four tables of spListOrderHistory.  Dates come as text:
-- SessionDate 'dd MMM yyyy HH:mm' (AllBookingsFromSessionDate 1 = that session time or later),
-- BookingDate 'dd MMM yyyy'.  Card filters look at the payments (masked card, stored token).
DROP PROCEDURE IF EXISTS spGetBookings$$
CREATE PROCEDURE spGetBookings(
    IN BookingId VARCHAR(64), IN CinemaId VARCHAR(10), IN MovieName VARCHAR(255), IN FirstName VARCHAR(100),
    IN LastName VARCHAR(100), IN MemberId VARCHAR(50), IN Email VARCHAR(255), IN Phone VARCHAR(50),
    IN ClientClass VARCHAR(50), IN SessionDate VARCHAR(30), IN BookingDate VARCHAR(30), IN CardHash VARCHAR(255),
    IN CardToken VARCHAR(255), IN CardFirstSixDigits VARCHAR(6), IN CardLastFourDigits VARCHAR(4),
    IN BookingNumber VARCHAR(20), IN AllBookingsFromSessionDate VARCHAR(10), IN CalrevelTransNumber VARCHAR(20))
BEGIN
    DECLARE vSession DATETIME DEFAULT COALESCE(STR_TO_DATE(NULLIF(SessionDate, ''), '%d %b %Y %H:%i'),
                                                STR_TO_DATE(NULLIF(SessionDate, ''), '%Y-%m-%d %H:%i:%s'));
    DECLARE vBooked DATE DEFAULT COALESCE(STR_TO_DATE(NULLIF(BookingDate, ''), '%d %b %Y'),
                                           STR_TO_DATE(NULLIF(BookingDate, ''), '%Y-%m-%d'));
    DECLARE vFrom INT DEFAULT fnIsYes(AllBookingsFromSessionDate);
    CALL spStartOrderHPick();
    INSERT INTO tmpOrderH (OrderH_intID)
    SELECT h.OrderH_intID
    FROM tblOrderHistory h
    WHERE (h.OrderH_intCalrevelBookingNumber <> 0 OR h.OrderH_intCalrevelTransNumber <> 0)
      AND (IFNULL(BookingId, '') = '' OR h.OrderH_strCalrevelBookingId = BookingId)
      AND (IFNULL(BookingNumber, '') = '' OR h.OrderH_intCalrevelBookingNumber = BookingNumber)
      AND (IFNULL(CalrevelTransNumber, '') = '' OR h.OrderH_intCalrevelTransNumber = CalrevelTransNumber)
      AND (IFNULL(CinemaId, '') = '' OR h.OrderH_strCinemaId = CinemaId)
      AND (IFNULL(FirstName, '') = '' OR h.OrderH_strFirstName = FirstName)
      AND (IFNULL(LastName, '') = '' OR h.OrderH_strLastName = LastName)
      AND (IFNULL(Email, '') = '' OR h.OrderH_strEmail = Email)
      AND (IFNULL(Phone, '') = '' OR h.OrderH_strPhone = Phone OR h.OrderH_strPhone2 = Phone)
      AND (IFNULL(MemberId, '') = '' OR MemberId IN (h.OrderH_strCustomMemberCode, h.OrderH_strCustomerId, IFNULL(h.OrderH_strLoyaltyMemberId, '')))
      AND (IFNULL(ClientClass, '') = '' OR h.OrderH_strClientClass = ClientClass)
      AND (vBooked IS NULL OR DATE(h.OrderH_dtmInitiated) = vBooked)
      AND (IFNULL(MovieName, '') = '' OR EXISTS (SELECT 1 FROM tblOrderTicketHistory t
            WHERE t.OrderH_intID = h.OrderH_intID AND t.OrderTH_strMovieName LIKE CONCAT('%', MovieName, '%')))
      AND (vSession IS NULL OR EXISTS (SELECT 1 FROM tblOrderTicketHistory t
            WHERE t.OrderH_intID = h.OrderH_intID
              AND (CASE WHEN vFrom = 1 THEN t.OrderTH_dtmSessionDateTime >= vSession
                        ELSE t.OrderTH_dtmSessionDateTime >= vSession AND t.OrderTH_dtmSessionDateTime < vSession + INTERVAL 1 MINUTE END)))
      AND (IFNULL(CardToken, '') = '' AND IFNULL(CardHash, '') = '' OR EXISTS (SELECT 1 FROM tblOrderPaymentHistory p
            WHERE p.OrderH_intID = h.OrderH_intID AND p.OrderPH_strSecureStoreId IN (IFNULL(CardToken, ''), IFNULL(CardHash, ''))))
      AND (IFNULL(CardFirstSixDigits, '') = '' OR EXISTS (SELECT 1 FROM tblOrderPaymentHistory p
            WHERE p.OrderH_intID = h.OrderH_intID AND LEFT(p.OrderPH_strCard, 6) = CardFirstSixDigits))
      AND (IFNULL(CardLastFourDigits, '') = '' OR EXISTS (SELECT 1 FROM tblOrderPaymentHistory p
            WHERE p.OrderH_intID = h.OrderH_intID AND RIGHT(p.OrderPH_strCard, 4) = CardLastFourDigits));
    CALL spListOrderHistory();
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

-- Picks a member's orders into tmpOrderH: by email when that finds any, else by loyalty member id.
DROP PROCEDURE IF EXISTS spPickMemberOrderHistory$$
CREATE PROCEDURE spPickMemberOrderHistory(IN pEmail VARCHAR(255), IN pLoyaltyMemberId VARCHAR(50))
BEGIN
    CALL spStartOrderHPick();
    IF IFNULL(pEmail, '') <> '' THEN
        INSERT INTO tmpOrderH (OrderH_intID)
        SELECT h.OrderH_intID FROM tblOrderHistory h WHERE h.OrderH_strEmail = pEmail;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM tmpOrderH) AND IFNULL(pLoyaltyMemberId, '') <> '' THEN
        INSERT INTO tmpOrderH (OrderH_intID)
        SELECT h.OrderH_intID FROM tblOrderHistory h WHERE h.OrderH_strLoyaltyMemberId = pLoyaltyMemberId;
    END IF;
END$$

-- DataServices.GetOrderHistory: a member's orders (by email first, else by loyalty member id)
-- as orders, payments, tickets, concessions.
DROP PROCEDURE IF EXISTS spGetOrderHistory$$
CREATE PROCEDURE spGetOrderHistory(IN OrderH_strEmail VARCHAR(255), IN OrderH_strLoyaltyMemberId VARCHAR(50))
BEGIN
    CALL spPickMemberOrderHistory(OrderH_strEmail, OrderH_strLoyaltyMemberId);
    CALL spListOrderHistory();
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

-- DataServices.GetConcessionHistory: the concessions a member bought (same member match).
DROP PROCEDURE IF EXISTS spGetInventoryHistory$$
CREATE PROCEDURE spGetInventoryHistory(IN OrderH_strEmail VARCHAR(255), IN OrderH_strLoyaltyMemberId VARCHAR(50))
BEGIN
    CALL spPickMemberOrderHistory(OrderH_strEmail, OrderH_strLoyaltyMemberId);
    SELECT h.OrderH_intID, h.OrderH_strCinemaId, h.OrderH_intCalrevelBookingNumber, h.OrderH_dtmInitiated,
           i.Item_strItemId, i.Item_strItemDescription, i.Item_strItemDescriptionAlt, i.OrderIH_intPriceInCents,
           i.OrderIH_intQty, i.OrderIH_intSequence, i.OrderIH_strStatus, IFNULL(i.OrderIH_strVoucherBarcode, '') AS OrderIH_strVoucherBarcode
    FROM tmpOrderH x
    JOIN tblOrderHistory h ON h.OrderH_intID = x.OrderH_intID
    JOIN tblOrderInventoryHistory i ON i.OrderH_intID = h.OrderH_intID
    ORDER BY h.OrderH_dtmInitiated DESC, i.OrderIH_intSequence;
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

-- DataServices.GetOrderHistoryByEmail: the orders made with an email address, newest first.
DROP PROCEDURE IF EXISTS spGetOrderHByEmail$$
CREATE PROCEDURE spGetOrderHByEmail(IN OrderH_strEmail VARCHAR(255))
BEGIN
    SELECT h.*, IFNULL(c.Cinema_strName, '') AS Cinema_strName
    FROM tblOrderHistory h
    LEFT JOIN tblCinema c ON c.Cinema_strID = h.OrderH_strCinemaId
    WHERE h.OrderH_strEmail = OrderH_strEmail
    ORDER BY h.OrderH_dtmInitiated DESC, h.OrderH_intID DESC;
END$$

-- DataServices.GetOrderHistoryID (scalar): the history id of a cinema's booking (by booking number
-- when one is given, else by transaction number); the newest when there are several.
DROP PROCEDURE IF EXISTS spGetOrderHID$$
CREATE PROCEDURE spGetOrderHID(IN OrderH_strCinemaId VARCHAR(10), IN OrderH_intCalrevelTransNumber VARCHAR(20), IN OrderH_intCalrevelBookingNumber VARCHAR(20))
BEGIN
    DECLARE vBooking INT DEFAULT IFNULL(CAST(NULLIF(TRIM(OrderH_intCalrevelBookingNumber), '') AS SIGNED), 0);
    DECLARE vTrans INT DEFAULT IFNULL(CAST(NULLIF(TRIM(OrderH_intCalrevelTransNumber), '') AS SIGNED), 0);
    SELECT h.OrderH_intID
    FROM tblOrderHistory h
    WHERE h.OrderH_strCinemaId = OrderH_strCinemaId
      AND (CASE WHEN vBooking > 0 THEN h.OrderH_intCalrevelBookingNumber = vBooking
                ELSE h.OrderH_intCalrevelTransNumber = vTrans END)
    ORDER BY h.OrderH_intID DESC
    LIMIT 1;
END$$

-- DataServices.GetOrderConfirmationByHID: the order with its cinema, for a confirmation page.
DROP PROCEDURE IF EXISTS spGetOrderConfirmationByHID$$
CREATE PROCEDURE spGetOrderConfirmationByHID(IN OrderH_intID VARCHAR(20))
BEGIN
    SELECT h.*, IFNULL(c.Cinema_strName, '') AS Cinema_strName, IFNULL(c.Cinema_strName_2, '') AS Cinema_strName_2,
           IFNULL(c.Cinema_strAddress1, '') AS Cinema_strAddress1, IFNULL(c.Cinema_strAddress2, '') AS Cinema_strAddress2,
           IFNULL(c.Cinema_strAddress3, '') AS Cinema_strAddress3, IFNULL(c.Cinema_strPhoneNumber, '') AS Cinema_strPhoneNumber,
           (SELECT COUNT(*) FROM tblOrderTicketHistory t WHERE t.OrderH_intID = h.OrderH_intID) AS TicketCount,
           (SELECT MIN(t.OrderTH_strMovieName) FROM tblOrderTicketHistory t WHERE t.OrderH_intID = h.OrderH_intID) AS OrderTH_strMovieName,
           (SELECT MIN(t.OrderTH_dtmSessionDateTime) FROM tblOrderTicketHistory t WHERE t.OrderH_intID = h.OrderH_intID) AS OrderTH_dtmSessionDateTime
    FROM tblOrderHistory h
    LEFT JOIN tblCinema c ON c.Cinema_strID = h.OrderH_strCinemaId
    WHERE h.OrderH_intID = OrderH_intID;
END$$

-- DataServices.GetOrderConfirmationTicketListByHID: the tickets of an order by ticket type
-- (price code, name, quantity, total).
DROP PROCEDURE IF EXISTS spGetOrderConfirmationTicketListByHID$$
CREATE PROCEDURE spGetOrderConfirmationTicketListByHID(IN OrderH_intID VARCHAR(20))
BEGIN
    SELECT t.OrderH_intID, t.OrderTH_intSessionId, MIN(t.OrderTH_strMovieName) AS OrderTH_strMovieName,
           MIN(t.OrderTH_dtmSessionDateTime) AS OrderTH_dtmSessionDateTime, t.Price_strCode,
           MIN(t.Price_strDescription) AS Price_strDescription, MIN(t.Price_strDescriptionAlt) AS Price_strDescriptionAlt,
           COUNT(*) AS TicketQty, MIN(t.OrderTH_intTicketPriceInCents) AS TicketPriceInCents,
           SUM(t.OrderTH_intTicketPriceInCents) AS TicketTotalInCents
    FROM tblOrderTicketHistory t
    WHERE t.OrderH_intID = OrderH_intID AND t.OrderTH_strStatus <> 'BD'
    GROUP BY t.OrderH_intID, t.OrderTH_intSessionId, t.Price_strCode
    ORDER BY t.OrderTH_intSessionId, t.Price_strCode;
END$$

-- DataServices.GetOrderConfirmationInventoryByHID: the concessions of an order by item.
DROP PROCEDURE IF EXISTS spGetOrderConfirmationInventoryByHID$$
CREATE PROCEDURE spGetOrderConfirmationInventoryByHID(IN OrderH_intID VARCHAR(20))
BEGIN
    SELECT i.OrderH_intID, i.Item_strItemId, MIN(i.Item_strItemDescription) AS Item_strItemDescription,
           MIN(i.Item_strItemDescriptionAlt) AS Item_strItemDescriptionAlt, SUM(i.OrderIH_intQty) AS ItemQty,
           MIN(i.OrderIH_intPriceInCents) AS ItemPriceInCents, SUM(i.OrderIH_intPriceInCents * i.OrderIH_intQty) AS ItemTotalInCents,
           MIN(IFNULL(i.OrderIH_strVoucherBarcode, '')) AS OrderIH_strVoucherBarcode,
           MIN(IFNULL(i.OrderIH_strDeliveryCode, '')) AS OrderIH_strDeliveryCode
    FROM tblOrderInventoryHistory i
    WHERE i.OrderH_intID = OrderH_intID AND i.OrderIH_strStatus <> 'BD'
    GROUP BY i.OrderH_intID, i.Item_strItemId
    ORDER BY MIN(i.OrderIH_intSequence);
END$$

-- DataServices.GetOrderConfirmationSeatDataByHID: the seats of an order's tickets (refunded ones
-- too, with their status).
DROP PROCEDURE IF EXISTS spGetOrderConfirmationSeatDataByHID$$
CREATE PROCEDURE spGetOrderConfirmationSeatDataByHID(IN OrderH_intID VARCHAR(20))
BEGIN
    SELECT t.OrderH_intID, t.OrderTH_intSessionId, t.OrderTH_strMovieName, t.OrderTH_dtmSessionDateTime,
           IFNULL(t.OrderTH_strScreenName, '') AS OrderTH_strScreenName, t.Price_strCode, t.Price_strDescription,
           t.OrderTH_strSeatRowId, t.OrderTH_strSeatNum, t.OrderTH_intSequence, t.OrderTH_strStatus
    FROM tblOrderTicketHistory t
    WHERE t.OrderH_intID = OrderH_intID
    ORDER BY t.OrderTH_intSessionId, t.OrderTH_strSeatRowId, t.OrderTH_strSeatNum;
END$$

-- DataServices.GetOrderConfirmationPaymentDataByHID: how an order was paid.
DROP PROCEDURE IF EXISTS spGetOrderConfirmationPaymentDataByHID$$
CREATE PROCEDURE spGetOrderConfirmationPaymentDataByHID(IN OrderH_intID VARCHAR(20))
BEGIN
    SELECT p.*
    FROM tblOrderPaymentHistory p
    WHERE p.OrderH_intID = OrderH_intID
    ORDER BY IFNULL(p.OrderPH_intPaymentSequence, 0), p.OrderPH_intPaymentID;
END$$

-- DataServices.GetOrderHistoryRefundDetail: a cinema's booking with what has been refunded of it.
DROP PROCEDURE IF EXISTS spGetOrderHRefundDetail$$
CREATE PROCEDURE spGetOrderHRefundDetail(IN OrderH_strCinemaId VARCHAR(10), IN OrderH_intCalrevelBookingNumber VARCHAR(20))
BEGIN
    SELECT h.OrderH_intID, h.OrderH_strUserId, h.OrderH_strCinemaId, h.OrderH_intCalrevelBookingNumber,
           h.OrderH_intCalrevelTransNumber, h.OrderH_strCalrevelBookingId, h.OrderH_intOrderValueinCents,
           h.OrderH_intBFeeValueinCents, h.OrderH_strPaid, h.OrderH_strCancelled, h.OrderH_strEmail,
           IFNULL(h.OrderH_strClientClass, '') AS OrderH_strClientClass, h.OrderH_strClientId,
           IFNULL((SELECT SUM(r.RefundH_intRefundValueinCents) FROM tblRefundHistory r
                    WHERE r.RefundH_strCinemaId = h.OrderH_strCinemaId
                      AND r.RefundH_intCalrevelBookingNumber = h.OrderH_intCalrevelBookingNumber), 0) AS RefundedValueInCents,
           (SELECT MAX(r.RefundH_dtmRefunded) FROM tblRefundHistory r
             WHERE r.RefundH_strCinemaId = h.OrderH_strCinemaId
               AND r.RefundH_intCalrevelBookingNumber = h.OrderH_intCalrevelBookingNumber) AS RefundH_dtmRefunded
    FROM tblOrderHistory h
    WHERE h.OrderH_strCinemaId = OrderH_strCinemaId AND h.OrderH_intCalrevelBookingNumber = OrderH_intCalrevelBookingNumber
    ORDER BY h.OrderH_intID DESC;
END$$

-- DataServices.GetOrderHistorySeat: the seats of a booking's tickets; seat mode 0 all, 1 package
-- tickets only, 2 tickets outside packages only.
DROP PROCEDURE IF EXISTS spGetOrderHistorySeat$$
CREATE PROCEDURE spGetOrderHistorySeat(IN OrderH_intCalrevelBookingNumber VARCHAR(20), IN OrderH_ohsSeatMode VARCHAR(20))
BEGIN
    DECLARE vMode VARCHAR(20) DEFAULT UPPER(IFNULL(OrderH_ohsSeatMode, '0'));
    SELECT h.OrderH_intID, h.OrderH_strCinemaId, h.OrderH_intCalrevelBookingNumber, t.OrderTH_intSessionId,
           t.Price_strCode, t.OrderTH_strSeatRowId, t.OrderTH_strSeatNum, t.OrderTH_intGridSeatRowId,
           t.OrderTH_intGridSeatNum, t.OrderTH_intPackageGroupNo, t.OrderTH_strParentTTypeCode, t.OrderTH_intSequence,
           t.OrderTH_strStatus
    FROM tblOrderHistory h
    JOIN tblOrderTicketHistory t ON t.OrderH_intID = h.OrderH_intID
    WHERE h.OrderH_intCalrevelBookingNumber = OrderH_intCalrevelBookingNumber
      AND (CASE WHEN vMode IN ('1', 'PACKAGE_ONLY') THEN t.OrderTH_intPackageGroupNo > 0
                WHEN vMode IN ('2', 'NON_PACKAGE_ONLY') THEN t.OrderTH_intPackageGroupNo = 0
                ELSE 1 END)
    ORDER BY t.OrderTH_intSessionId, t.OrderTH_strSeatRowId, t.OrderTH_strSeatNum;
END$$

-- DataServices.GetPrintStream: the print streams kept for a user's order, newest first.
DROP PROCEDURE IF EXISTS spGetOrderPrint$$
CREATE PROCEDURE spGetOrderPrint(IN Order_strUserId VARCHAR(64), IN OrderP_strPrintDocType VARCHAR(50))
BEGIN
    SELECT p.*
    FROM tblOrderPrint p
    WHERE p.Order_strUserId = Order_strUserId
      AND (IFNULL(OrderP_strPrintDocType, '') = '' OR p.OrderP_strPrintDocType = OrderP_strPrintDocType)
    ORDER BY p.OrderP_intPrintId DESC;
END$$

-- Lists one page (rows intStartRowIndex + 1 .. + intMaximumRows; 0 rows = all) of the orders in
-- tmpOrderH for the transaction searches, and the number of orders found in intRowCount.
-- TransactionStatus: Cancelled, Refunded, Paid, Unpaid (booked, not paid) or Incomplete.
DROP PROCEDURE IF EXISTS spListTransactionsPage$$
CREATE PROCEDURE spListTransactionsPage(IN intStartRowIndex VARCHAR(20), IN intMaximumRows VARCHAR(20), INOUT intRowCount INT)
BEGIN
    DECLARE vStart INT DEFAULT GREATEST(IFNULL(CAST(NULLIF(intStartRowIndex, '') AS SIGNED), 0), 0);
    DECLARE vMax INT DEFAULT IFNULL(CAST(NULLIF(intMaximumRows, '') AS SIGNED), 0);
    SELECT COUNT(*) INTO intRowCount FROM tmpOrderH;
    IF vMax <= 0 THEN
        SET vMax = 2147483647;
    END IF;
    SELECT h.OrderH_intID, h.OrderH_strUserId, h.OrderH_strCinemaId, IFNULL(c.Cinema_strName, '') AS Cinema_strName,
           h.OrderH_intCalrevelBookingNumber, IFNULL(h.OrderH_strCalrevelBookingId, '') AS OrderH_strCalrevelBookingId,
           h.OrderH_intCalrevelTransNumber, h.OrderH_strBookingRef, h.OrderH_dtmInitiated, h.OrderH_strFirstName,
           h.OrderH_strLastName, h.OrderH_strEmail, h.OrderH_strPhone, h.OrderH_strCard, h.OrderH_intOrderValueinCents,
           IFNULL(h.OrderH_intRefundValueinCents, 0) AS OrderH_intRefundValueinCents, h.OrderH_strPaid, h.OrderH_strCancelled,
           h.OrderH_strClientId, IFNULL(h.OrderH_strClientClass, '') AS OrderH_strClientClass,
           IFNULL((SELECT MIN(t.OrderTH_strMovieName) FROM tblOrderTicketHistory t WHERE t.OrderH_intID = h.OrderH_intID), '') AS OrderTH_strMovieName,
           (SELECT MIN(t.OrderTH_dtmSessionDateTime) FROM tblOrderTicketHistory t WHERE t.OrderH_intID = h.OrderH_intID) AS OrderTH_dtmSessionDateTime,
           fnTransactionStatus(h.OrderH_strCancelled, h.OrderH_intRefundValueinCents, h.OrderH_strPaid, h.OrderH_intCalrevelBookingNumber) AS TransactionStatus
    FROM tmpOrderH x
    JOIN tblOrderHistory h ON h.OrderH_intID = x.OrderH_intID
    LEFT JOIN tblCinema c ON c.Cinema_strID = h.OrderH_strCinemaId
    ORDER BY h.OrderH_dtmInitiated DESC, h.OrderH_intID DESC
    LIMIT vStart, vMax;
END$$

DROP FUNCTION IF EXISTS fnTransactionStatus$$
CREATE FUNCTION fnTransactionStatus(pCancelled VARCHAR(1), pRefund INT, pPaid VARCHAR(1), pBooking INT) RETURNS VARCHAR(20) DETERMINISTIC
BEGIN
    RETURN CASE WHEN pCancelled = 'Y' THEN 'Cancelled'
                WHEN IFNULL(pRefund, 0) > 0 THEN 'Refunded'
                WHEN pPaid = 'Y' THEN 'Paid'
                WHEN IFNULL(pBooking, 0) > 0 THEN 'Unpaid'
                ELSE 'Incomplete' END;
END$$

-- DataServices.GetTransactionsByBookingId.
DROP PROCEDURE IF EXISTS spGetTransactionsByBookingId$$
CREATE PROCEDURE spGetTransactionsByBookingId(
    IN strCalrevelBookingId VARCHAR(64), IN intStartRowIndex VARCHAR(20), IN intMaximumRows VARCHAR(20), INOUT intRowCount INT)
BEGIN
    CALL spStartOrderHPick();
    INSERT INTO tmpOrderH (OrderH_intID)
    SELECT h.OrderH_intID FROM tblOrderHistory h WHERE h.OrderH_strCalrevelBookingId = strCalrevelBookingId;
    CALL spListTransactionsPage(intStartRowIndex, intMaximumRows, intRowCount);
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

-- DataServices.GetTransactionsByCinemaAndTransactionId.
DROP PROCEDURE IF EXISTS spGetTransactionsByCinemaAndTransactionId$$
CREATE PROCEDURE spGetTransactionsByCinemaAndTransactionId(
    IN strCinemaId VARCHAR(10), IN intCalrevelTransNumber VARCHAR(20), IN intStartRowIndex VARCHAR(20),
    IN intMaximumRows VARCHAR(20), INOUT intRowCount INT)
BEGIN
    CALL spStartOrderHPick();
    INSERT INTO tmpOrderH (OrderH_intID)
    SELECT h.OrderH_intID FROM tblOrderHistory h
    WHERE h.OrderH_strCinemaId = strCinemaId AND h.OrderH_intCalrevelTransNumber = intCalrevelTransNumber;
    CALL spListTransactionsPage(intStartRowIndex, intMaximumRows, intRowCount);
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

-- DataServices.GetTransactionsByPaymentReference: by a payment's transaction reference (or the
-- order's booking reference).
DROP PROCEDURE IF EXISTS spGetTransactionsByPaymentReference$$
CREATE PROCEDURE spGetTransactionsByPaymentReference(
    IN strPaymentReference VARCHAR(100), IN intStartRowIndex VARCHAR(20), IN intMaximumRows VARCHAR(20), INOUT intRowCount INT)
BEGIN
    CALL spStartOrderHPick();
    INSERT INTO tmpOrderH (OrderH_intID)
    SELECT h.OrderH_intID FROM tblOrderHistory h
    WHERE h.OrderH_strBookingRef = strPaymentReference
       OR EXISTS (SELECT 1 FROM tblOrderPaymentHistory p WHERE p.OrderH_intID = h.OrderH_intID AND p.OrderPH_strTransactionRef = strPaymentReference);
    CALL spListTransactionsPage(intStartRowIndex, intMaximumRows, intRowCount);
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

-- DataServices.GetTransactionsByComplexFilter: by every filter given (NULL or '' = none): order
-- date range, cinema, status (see spListTransactionsPage), film (part of its name), email, names,
-- card (masked number ending or full match).
DROP PROCEDURE IF EXISTS spGetTransactionsByComplexFilter$$
CREATE PROCEDURE spGetTransactionsByComplexFilter(
    IN dtmFrom VARCHAR(30), IN dtmTo VARCHAR(30), IN strCinemaId VARCHAR(10), IN strTransactionStatus VARCHAR(20),
    IN strMovieName VARCHAR(255), IN strEmail VARCHAR(255), IN strFirstName VARCHAR(100), IN strLastName VARCHAR(100),
    IN strCard VARCHAR(50), IN intStartRowIndex VARCHAR(20), IN intMaximumRows VARCHAR(20), INOUT intRowCount INT)
BEGIN
    DECLARE vFrom DATETIME DEFAULT CAST(NULLIF(dtmFrom, '') AS DATETIME);
    DECLARE vTo DATETIME DEFAULT CAST(NULLIF(dtmTo, '') AS DATETIME);
    CALL spStartOrderHPick();
    INSERT INTO tmpOrderH (OrderH_intID)
    SELECT h.OrderH_intID FROM tblOrderHistory h
    WHERE (vFrom IS NULL OR h.OrderH_dtmInitiated >= vFrom)
      AND (vTo IS NULL OR h.OrderH_dtmInitiated <= vTo)
      AND (IFNULL(strCinemaId, '') = '' OR h.OrderH_strCinemaId = strCinemaId)
      AND (IFNULL(strTransactionStatus, '') = ''
           OR fnTransactionStatus(h.OrderH_strCancelled, h.OrderH_intRefundValueinCents, h.OrderH_strPaid, h.OrderH_intCalrevelBookingNumber) = strTransactionStatus)
      AND (IFNULL(strEmail, '') = '' OR h.OrderH_strEmail = strEmail)
      AND (IFNULL(strFirstName, '') = '' OR h.OrderH_strFirstName = strFirstName)
      AND (IFNULL(strLastName, '') = '' OR h.OrderH_strLastName = strLastName)
      AND (IFNULL(strCard, '') = '' OR h.OrderH_strCard = strCard OR RIGHT(h.OrderH_strCard, 4) = RIGHT(strCard, 4)
           OR EXISTS (SELECT 1 FROM tblOrderPaymentHistory p WHERE p.OrderH_intID = h.OrderH_intID
                        AND (p.OrderPH_strCard = strCard OR RIGHT(p.OrderPH_strCard, 4) = RIGHT(strCard, 4))))
      AND (IFNULL(strMovieName, '') = '' OR EXISTS (SELECT 1 FROM tblOrderTicketHistory t
            WHERE t.OrderH_intID = h.OrderH_intID AND t.OrderTH_strMovieName LIKE CONCAT('%', strMovieName, '%')));
    CALL spListTransactionsPage(intStartRowIndex, intMaximumRows, intRowCount);
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

-- Lists the orders in tmpOrderH in full: orders, tickets, concessions, payments, refunds.
DROP PROCEDURE IF EXISTS spListTransactionDetails$$
CREATE PROCEDURE spListTransactionDetails()
BEGIN
    SELECT h.*, IFNULL(c.Cinema_strName, '') AS Cinema_strName,
           fnTransactionStatus(h.OrderH_strCancelled, h.OrderH_intRefundValueinCents, h.OrderH_strPaid, h.OrderH_intCalrevelBookingNumber) AS TransactionStatus
    FROM tmpOrderH x
    JOIN tblOrderHistory h ON h.OrderH_intID = x.OrderH_intID
    LEFT JOIN tblCinema c ON c.Cinema_strID = h.OrderH_strCinemaId
    ORDER BY h.OrderH_intID;
    SELECT t.* FROM tmpOrderH x JOIN tblOrderTicketHistory t ON t.OrderH_intID = x.OrderH_intID
    ORDER BY t.OrderH_intID, t.OrderTH_intSequence, t.OrderTH_intTicketId;
    SELECT i.* FROM tmpOrderH x JOIN tblOrderInventoryHistory i ON i.OrderH_intID = x.OrderH_intID
    ORDER BY i.OrderH_intID, i.OrderIH_intSequence, i.OrderIH_intInventoryId;
    SELECT p.* FROM tmpOrderH x JOIN tblOrderPaymentHistory p ON p.OrderH_intID = x.OrderH_intID
    ORDER BY p.OrderH_intID, p.OrderPH_intPaymentID;
    SELECT r.*, h.OrderH_intID
    FROM tmpOrderH x
    JOIN tblOrderHistory h ON h.OrderH_intID = x.OrderH_intID
    JOIN tblRefundHistory r ON r.RefundH_strCinemaId = h.OrderH_strCinemaId
                           AND r.RefundH_intCalrevelTransNumber = h.OrderH_intCalrevelTransNumber
                           AND h.OrderH_intCalrevelTransNumber <> 0
    ORDER BY r.RefundH_intID;
END$$

-- DataServices.GetTransactionDetails(Integer): one order in full.
DROP PROCEDURE IF EXISTS spGetTransactionDetailsByOrderHistoryId$$
CREATE PROCEDURE spGetTransactionDetailsByOrderHistoryId(IN intOrderHistoryId VARCHAR(20))
BEGIN
    CALL spStartOrderHPick();
    INSERT INTO tmpOrderH (OrderH_intID)
    SELECT h.OrderH_intID FROM tblOrderHistory h WHERE h.OrderH_intID = intOrderHistoryId;
    CALL spListTransactionDetails();
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

-- DataServices.GetTransactionDetails(String): the orders of a web user id in full.
DROP PROCEDURE IF EXISTS spGetTransactionDetailsByOrderUserId$$
CREATE PROCEDURE spGetTransactionDetailsByOrderUserId(IN strUserId VARCHAR(64))
BEGIN
    CALL spStartOrderHPick();
    INSERT INTO tmpOrderH (OrderH_intID)
    SELECT h.OrderH_intID FROM tblOrderHistory h WHERE h.OrderH_strUserId = strUserId;
    CALL spListTransactionDetails();
    DROP TEMPORARY TABLE IF EXISTS tmpOrderH;
END$$

DELIMITER ;
