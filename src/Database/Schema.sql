-- =====================================================================================================
-- Schema.sql : tables and views used by the school-library program (T-SQL as SQL Server accepts it).
--
-- Statements are separated by a line holding only GO. Only plain CREATE TABLE / CREATE VIEW is used.
-- Names are spelled as most of the code spells them (full-width Ｔ＿ / Ｑ＿ prefixes). The code also
-- writes some of them with an ASCII T (T＿図書, T＿貸出, T＿基本情報, T＿生徒) or an ASCII underscore
-- (T_貸出), and some column names with ASCII digits (集計名1 for 集計名１). These resolve to the names
-- below only on a width-insensitive collation (for example Japanese_CI_AS), which the program assumes.
--
-- Type rules followed (from how the code uses each column):
--   * book/user numbers (登録番号, 利用者番号, 生徒番号) are bigint: they are compared with numeric
--     parameters and literals and may be up to 10 digits (9999999999 appears as a range end);
--   * flags that the code reads as Boolean or compares with True (Ｔ＿貸出.貸出中フラグ, the Ｔ＿図書
--     flags, the check boxes of Ｔ＿基本情報) are bit; flags that take 0/1/2/3 are int;
--   * dates are datetime (ISNULL(x,1900/01/01) on 集計スタート/エンド needs datetime);
--   * text is nvarchar.
-- Column names that several tables share were kept out of tables where the joins of the program use them
-- unqualified (for example 書名 only in Ｔ＿図書詳細 among the search joins, 貸出中フラグ only in
-- Ｔ＿貸出 and the view over it, 生徒番号 not in Ｔ＿図書 or Ｑ＿貸出可能冊数).
-- =====================================================================================================


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿基本情報 : single-row settings of the school and the library.
-- Read by clsCommon.GetBaseinfo (every column below), frm_01_Main (SELECT *: 学校名, 個人貸出期間(生徒）),
-- frm_05_Map (区間冊数 and the lending settings), frm_21_Rental (予約順優先), frm_25_Kojinn (CD有無),
-- frm_Etc_Yoyaku (学校名, 予約保管期限, 予約可能冊数).
-- The bracketed names mix an ASCII "(" with a full-width "）", exactly as the code spells them.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿基本情報 (
    都道府県名                          nvarchar(20)   NULL,
    学校名                              nvarchar(100)  NULL,
    郵便番号                            nvarchar(10)   NULL,
    所在地                              nvarchar(200)  NULL,
    校長名                              nvarchar(50)   NULL,
    最高学年                            int            NULL,
    [最大貸出可能冊数(職員）]           int            NULL,
    [最大貸出可能冊数(生徒）]           int            NULL,
    [個人貸出期間(職員）]               int            NULL,
    [個人貸出期間(生徒）]               int            NULL,
    クラス貸出期間                      int            NULL,
    -- 0 = no check, 1 = warn, 2 = refuse (frm_21_Rental.LoanLimit.vb), so int, not bit
    [最大貸出可能冊数フラグ(職員）]     int            NULL,
    [最大貸出可能冊数フラグ(生徒）]     int            NULL,
    [個人貸出期間フラグ(職員）]         int            NULL,
    [個人貸出期間フラグ(生徒）]         int            NULL,
    クラス貸出期間フラグ                int            NULL,
    貸出期間延長                        int            NULL,
    貸出期間延長チェック                bit            NULL,
    帯出禁止フラグ                      bit            NULL,
    情報保護                            bit            NULL,
    -- selected with ISNULL(x,'') and never read: kept as text
    ラベル１段印刷                      nvarchar(10)   NULL,
    ラベル３段印刷                      nvarchar(10)   NULL,
    -- 0 = show returned books too, 1 = hide them (frm_21_Rental.ReserveMessages.vb)
    貸出実績表示                        int            NULL,
    -- number ranges: ISNULL(…,9999999999) needs a type wider than int
    蔵書スタート番号                    bigint         NULL,
    蔵書エンド番号                      bigint         NULL,
    生徒スタート番号                    bigint         NULL,
    生徒エンド番号                      bigint         NULL,
    不明図書処理回数                    int            NULL,
    登録番号自動表示                    bit            NULL,
    -- compared with 1 (frm_21_Rental.ReserveMessages.vb / .ReserveAndTypes.vb)
    予約表示                            int            NULL,
    予約表示フラグ                      bit            NULL,
    図書記号項目                        nvarchar(50)   NULL,
    個人宛メッセージ                    nvarchar(255)  NULL,
    返却日貸出                          bit            NULL,
    自動返却貸出                        bit            NULL,
    生徒並び替え１                      nvarchar(50)   NULL,
    生徒並び替え２                      nvarchar(50)   NULL,
    生徒並び替え３                      nvarchar(50)   NULL,
    生徒並び替え４                      nvarchar(50)   NULL,
    生徒並び替え５                      nvarchar(50)   NULL,
    生徒並び替え６                      nvarchar(50)   NULL,
    区間冊数                            int            NULL,
    -- term names and ranges; frm_05_Map spells them 集計名1 … with ASCII digits
    集計名１                            nvarchar(20)   NULL,
    集計スタート１                      datetime       NULL,
    集計エンド１                        datetime       NULL,
    集計名２                            nvarchar(20)   NULL,
    集計スタート２                      datetime       NULL,
    集計エンド２                        datetime       NULL,
    集計名３                            nvarchar(20)   NULL,
    集計スタート３                      datetime       NULL,
    集計エンド３                        datetime       NULL,
    集計名４                            nvarchar(20)   NULL,
    集計スタート４                      datetime       NULL,
    集計エンド４                        datetime       NULL,
    -- compared with 1 (frm_25_Kojinn.vb)
    CD有無                              int            NULL,
    予約可能冊数                        int            NULL,
    -- options of the settings screen, selected with ISNULL(…,0) and not read
    受入日                              int            NULL,
    請求番号                            int            NULL,
    自動バックアップ                    int            NULL,
    自動バックアップ指定                nvarchar(255)  NULL,
    -- milliseconds for the clear timer of the counter screen; read without ISNULL, so never NULL
    貸出返却画面クリア時間              int            NOT NULL DEFAULT 60000,
    媒体チェック                        bit            NULL,
    指定休館日1                         nvarchar(100)  NULL,
    指定休館日2                         nvarchar(100)  NULL,
    指定休館日3                         nvarchar(100)  NULL,
    指定休館日4                         nvarchar(100)  NULL,
    指定休館日5                         nvarchar(100)  NULL,
    指定休館日6                         nvarchar(100)  NULL,
    指定休館日7                         nvarchar(100)  NULL,
    指定休館日10                        nvarchar(100)  NULL,
    -- read without ISNULL into a Boolean, so never NULL
    予約者名表示                        bit            NOT NULL DEFAULT 1,
    その他                              nvarchar(255)  NULL,
    予約保管期限                        int            NULL,
    -- read with CInt (frm_21_Rental.ReserveAndTypes.vb)
    予約順優先                          int            NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿メッセージ : notices. ID = 2 is the library-wide notice (all rows joined in 生徒番号 order:
-- frm_01_Main, frm_21_Rental.BookAndMessages.vb); ID = 1 is a message to one user (生徒番号 = 利用者番号:
-- frm_21_Rental.BookAndMessages.vb, .ReserveMessages.vb). Read only.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿メッセージ (
    ID                                  int            NOT NULL,
    生徒番号                            bigint         NOT NULL DEFAULT 0,
    メッセージ                          nvarchar(500)  NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿利用者 : borrowers (pupils and staff). Read by frm_21_Rental (利用者区分, 利用者氏名, 利用者,
-- ふりがな; joins on 利用者番号 = Ｔ＿貸出.生徒番号), frm_05_Map, frm_22_Rireki, frm_25_Kojinn,
-- frm_Etc_Yoyaku (also 性別). 利用者 is the affiliation shown on the counter screen (for example
-- 3年1組 or 職員). 利用者区分: 1 = pupil (0 is treated as 1), 2 = staff; compared with a string
-- parameter, which SQL Server converts. 性別 is '1' (男) / '2' (女).
-- 学科, 学年, クラス, 出席番号 and その他生徒番号1 (an alternative card code) are read through the
-- view Ｔ＿生徒 below.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿利用者 (
    利用者番号                          bigint         NOT NULL PRIMARY KEY,
    利用者区分                          int            NOT NULL DEFAULT 1,
    利用者氏名                          nvarchar(50)   NULL,
    ふりがな                            nvarchar(100)  NULL,
    性別                                nvarchar(1)    NULL,
    利用者                              nvarchar(50)   NULL,
    学科                                nvarchar(50)   NULL,
    学年                                int            NULL,
    クラス                              nvarchar(10)   NULL,
    出席番号                            int            NULL,
    その他生徒番号1                     nvarchar(50)   NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿生徒 (the code writes T＿生徒 with an ASCII T; same name on a width-insensitive server).
-- Used by clsSerchCute (SELECT 生徒番号 … WHERE その他生徒番号1=@No, COUNT(その他生徒番号1)) and
-- frm_ClassRental (GROUP BY ISNULL(学科,''), ISNULL(学年,''), ISNULL(クラス,'')).
-- A VIEW over Ｔ＿利用者, not a second table: the 生徒番号 that clsSerchCute returns is used by its
-- callers as the borrower number, i.e. Ｔ＿利用者.利用者番号 (the loan and reservation tables still call
-- that number 生徒番号), and the classes offered by frm_ClassRental are the classes of the registered
-- pupils. A separate table would have to be kept in step with Ｔ＿利用者 by hand. Staff rows are not
-- filtered out: an alternative card code must work for them as well, and frm_ClassRental drops rows
-- whose クラス is empty.
-- -----------------------------------------------------------------------------------------------------
CREATE VIEW Ｔ＿生徒 AS
SELECT Ｔ＿利用者.利用者番号 AS 生徒番号,
       Ｔ＿利用者.その他生徒番号1,
       Ｔ＿利用者.学科,
       Ｔ＿利用者.学年,
       Ｔ＿利用者.クラス,
       Ｔ＿利用者.出席番号,
       Ｔ＿利用者.利用者氏名,
       Ｔ＿利用者.ふりがな,
       Ｔ＿利用者.利用者区分
FROM Ｔ＿利用者;
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿図書詳細 : one row per title, key ID. Read by the searches (Form1, frm_13_Search, frm_14_Search),
-- the detail screen (frm_Etc_BookID_Detail), the counter (書名) and the reservation screens.
-- 版年 and 本体価格 are numbers (CAST/CDbl/CInt); 頁数 is text (ISNULL(頁数,'　'), Val([頁数]));
-- ISBN is stored hyphenated (the searches build patterns like '%978-4-xxxxxx-xx-c%').
-- The …かな columns hold half-width katakana: the searches convert the typed text with StrConv(…,Narrow).
-- 帯出禁止フラグ is kept on Ｔ＿図書 only; dead code in frm_13/frm_14_Search (Kintai) reads it from this
-- table with "= TRUE", which SQL Server rejects anyway, and a second copy here would make the
-- unqualified 帯出禁止フラグ of the search conditions ambiguous.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿図書詳細 (
    ID                                  int            NOT NULL PRIMARY KEY,
    書名                                nvarchar(255)  NULL,
    書名かな                            nvarchar(255)  NULL,
    副書名                              nvarchar(255)  NULL,
    副書名かな                          nvarchar(255)  NULL,
    叢書名等                            nvarchar(255)  NULL,
    叢書名等かな                        nvarchar(255)  NULL,
    著者名                              nvarchar(255)  NULL,
    著者名かな                          nvarchar(255)  NULL,
    出版社                              nvarchar(100)  NULL,
    版年                                int            NULL,
    頁数                                nvarchar(20)   NULL,
    本体価格                            int            NULL,
    ISBN                                nvarchar(20)   NULL,
    判型                                nvarchar(20)   NULL,
    内容紹介                            nvarchar(2000) NULL,
    件名                                nvarchar(255)  NULL,
    TRCMARCNO                           nvarchar(20)   NULL,
    キーワード                          nvarchar(255)  NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿図書 : one row per copy, key 登録番号, title in ID (= Ｔ＿図書詳細.ID). Read by the counter
-- (frm_21_Rental: 請求番号, 媒体種別, 媒体種別CD and the three flags), the searches (every column below
-- appears in the keyword search of Form1), the detail screen, the reservation screens and clsSerchCute
-- (その他登録番号1, an alternative label code). The flags are read as Boolean (frm_Etc_BookID_Detail,
-- frm_21_Rental.BookAndMessages.vb) and compared with 0/1, so bit.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿図書 (
    登録番号                            bigint         NOT NULL PRIMARY KEY,
    ID                                  int            NOT NULL,
    その他登録番号1                     nvarchar(50)   NULL,
    受入日                              datetime       NULL,
    受入先                              nvarchar(100)  NULL,
    財源                                nvarchar(50)   NULL,
    価格                                int            NULL,
    分類                                int            NULL,
    分類_T                              nvarchar(50)   NULL,
    分類記号                            nvarchar(20)   NULL,
    図書記号                            nvarchar(20)   NULL,
    巻冊記号                            nvarchar(20)   NULL,
    別置記号                            nvarchar(20)   NULL,
    請求番号                            nvarchar(50)   NULL,
    保管場所                            nvarchar(50)   NULL,
    媒体種別CD                          nvarchar(10)   NULL,
    媒体種別                            nvarchar(50)   NULL,
    帯出禁止フラグ                      bit            NOT NULL DEFAULT 0,
    除籍フラグ                          bit            NOT NULL DEFAULT 0,
    除籍番号                            int            NULL,
    除籍年月日                          datetime       NULL,
    除籍理由                            nvarchar(100)  NULL,
    不明図書フラグ                      bit            NOT NULL DEFAULT 0,
    不明図書回数                        int            NOT NULL DEFAULT 0,
    不明日                              datetime       NULL,
    不明理由                            nvarchar(100)  NULL,
    点検フラグ                          bit            NOT NULL DEFAULT 0,
    バーコード印刷済フラグ              bit            NOT NULL DEFAULT 0,
    背ラベル印刷済フラグ                bit            NOT NULL DEFAULT 0,
    任意項目                            nvarchar(255)  NULL,
    付記事項                            nvarchar(255)  NULL,
    注記                                nvarchar(255)  NULL,
    備考                                nvarchar(255)  NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿貸出 : loans, one row per lending. Written by frm_21_Rental (INSERT in .10.vb with the columns
-- 登録番号 … 時間; UPDATE of 貸出中フラグ/返却年月日 on return and undo; DELETE on cancel) and read by
-- nearly every screen. 生徒番号 = Ｔ＿利用者.利用者番号, or 0 for a class loan, which is told apart by
-- 学科/学年/クラス. 貸出中フラグ: 1 while lent, 0 once returned; read as Boolean and compared with True
-- (frm_21_Rental.LoanWorkTable.vb), so bit. 返却年月日 is NULL while lent. 学年 receives the literal 0 when blank.
-- 年/月/日/学期/期間範囲/時間 are the statistics fields filled at lending (期間範囲 like '2_12',
-- 時間 like '10:5:250'). 書名 and 請求番号 are read only from the previous-year database
-- (frm_21_Rental.PastYearAndColors.vb, M_KClass). The program inserts without a key, hence the IDENTITY 貸出連番,
-- which no statement names.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿貸出 (
    貸出連番                            int            IDENTITY(1,1) NOT NULL PRIMARY KEY,
    登録番号                            bigint         NOT NULL,
    生徒番号                            bigint         NOT NULL DEFAULT 0,
    貸出中フラグ                        bit            NOT NULL DEFAULT 1,
    貸出年月日                          datetime       NULL,
    返却予定日                          datetime       NULL,
    返却年月日                          datetime       NULL,
    学科                                nvarchar(50)   NULL,
    学年                                int            NULL,
    クラス                              nvarchar(10)   NULL,
    年                                  int            NULL,
    月                                  int            NULL,
    日                                  int            NULL,
    学期                                nvarchar(20)   NULL,
    期間範囲                            nvarchar(20)   NULL,
    時間                                nvarchar(20)   NULL,
    書名                                nvarchar(255)  NULL,
    請求番号                            nvarchar(50)   NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿貸出履歴 : loans of earlier years. Read only by frm_Etc_BookID_Detail (SELECT 登録番号,返却年月日
-- … WHERE 登録番号=n), which shows a copy as lent when it has any row here; the other columns are
-- for completeness.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿貸出履歴 (
    登録番号                            bigint         NOT NULL,
    生徒番号                            bigint         NULL,
    貸出年月日                          datetime       NULL,
    返却予定日                          datetime       NULL,
    返却年月日                          datetime       NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿予約 : reservations of a title (ID = Ｔ＿図書詳細.ID) by a borrower (生徒番号 = 利用者番号).
-- INSERT (予約日, ID, 生徒番号) by frm_Etc_Yoyaku_function and frm_21_Rental.UndoAndDates.vb (undo); DELETE by
-- 予約日+ID+生徒番号 or ID+生徒番号; read by frm_21_Rental and frm_Etc_Yoyaku. 予約日 carries the time
-- ('yyyy/MM/dd HH:mm:ss') and is matched exactly on delete. Inserted without a key, hence 予約連番.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿予約 (
    予約連番                            int            IDENTITY(1,1) NOT NULL PRIMARY KEY,
    予約日                              datetime       NOT NULL,
    ID                                  int            NOT NULL,
    生徒番号                            bigint         NOT NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿予約ランク : reservation queue kept by frm_Etc_Yoyaku: INSERT (予約日, ID, 生徒番号) in
-- frm_Etc_Yoyaku_function.vb, DELETE … WHERE 予約日=@予約日 AND ID=@ID AND 生徒番号=@生徒番号 in
-- frm_Etc_Yoyaku.5.vb. Inserted without a key, hence 予約ランク連番.
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿予約ランク (
    予約ランク連番                      int            IDENTITY(1,1) NOT NULL PRIMARY KEY,
    予約日                              datetime       NOT NULL,
    ID                                  int            NOT NULL,
    生徒番号                            bigint         NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｔ＿個人別読書実績 : per-user reading record. Only frm_14_Search uses it: LEFT JOIN … ON
-- Ｔ＿図書.ID = Ｔ＿個人別読書実績.登録番号 and [貸出可能冊数]-IsNull([生徒番号],0). 生徒番号 must exist
-- in no other table of that join (it is written unqualified).
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿個人別読書実績 (
    生徒番号                            bigint         NOT NULL,
    登録番号                            bigint         NOT NULL,
    貸出年月日                          datetime       NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Master tables: value lists for the choice fields of the search screens (frm_13_Search.5.vb,
-- frm_14_Search.5.vb): SELECT <value> AS コンボ内容 FROM … WHERE <value><>'' … ORDER BY ID (媒体種別,
-- 受入財源, 受入先, 保管場所) or GROUP BY/ORDER BY <value> (出版社, 除籍理由, the latter also for
-- 不明理由).
-- -----------------------------------------------------------------------------------------------------
CREATE TABLE Ｔ＿媒体種別マスタ (
    ID                                  int            NOT NULL PRIMARY KEY,
    媒体種別CD                          nvarchar(10)   NULL,
    媒体種別                            nvarchar(50)   NULL
);
GO

CREATE TABLE Ｔ＿受入財源マスタ (
    ID                                  int            NOT NULL PRIMARY KEY,
    受入財源                            nvarchar(50)   NULL
);
GO

CREATE TABLE Ｔ＿受入先マスタ (
    ID                                  int            NOT NULL PRIMARY KEY,
    受入先                              nvarchar(100)  NULL
);
GO

CREATE TABLE Ｔ＿保管場所マスタ (
    ID                                  int            NOT NULL PRIMARY KEY,
    保管場所                            nvarchar(50)   NULL
);
GO

CREATE TABLE Ｔ＿出版社マスタ (
    ID                                  int            NOT NULL PRIMARY KEY,
    出版社                              nvarchar(100)  NULL
);
GO

CREATE TABLE Ｔ＿除籍理由マスタ (
    ID                                  int            NOT NULL PRIMARY KEY,
    除籍理由                            nvarchar(100)  NULL
);
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｑ＿蔵書_貸出中 : copies that are lent now (one row per copy), with their title ID.
-- frm_21_Rental.ReserveAndTypes.vb joins it as LEFT JOIN Ｑ＿蔵書_貸出中 ON Ｔ＿予約.ID = Ｑ＿蔵書_貸出中.ID
-- WHERE Ｑ＿蔵書_貸出中.貸出中フラグ Is Null, i.e. it keeps reserved titles none of whose copies is out
-- ("「蔵書_貸出中」に無い「本」"). Also used below by Ｑ＿貸出可能冊数.
-- -----------------------------------------------------------------------------------------------------
CREATE VIEW Ｑ＿蔵書_貸出中 AS
SELECT Ｔ＿図書.ID,
       Ｔ＿図書.登録番号,
       Ｔ＿貸出.貸出中フラグ
FROM Ｔ＿図書 INNER JOIN Ｔ＿貸出 ON Ｔ＿図書.登録番号 = Ｔ＿貸出.登録番号
WHERE Ｔ＿貸出.貸出中フラグ = 1
GROUP BY Ｔ＿図書.ID, Ｔ＿図書.登録番号, Ｔ＿貸出.貸出中フラグ;
GO


-- -----------------------------------------------------------------------------------------------------
-- Ｑ＿貸出可能冊数 : copy counts per title (ID = Ｔ＿図書.ID = Ｔ＿図書詳細.ID), one row per title.
-- Used by Form1, frm_13_Search, frm_14_Search (icon CASE: 貸出可能冊数>0, =0, 帯出禁止カウント>0,
-- 蔵書数>1 AND 貸出冊数>0, 不明カウント, 除籍カウント) and frm_21_Rental.BookAndMessages.vb (SELECT 貸出可能冊数 … WHERE ID=n).
--   蔵書数           copies neither withdrawn nor missing
--   貸出冊数         copies lent now
--   貸出可能冊数     copies neither withdrawn, missing, barred from lending nor lent now
--   帯出禁止カウント copies barred from lending
--   不明カウント     copies marked missing
--   除籍カウント     copies withdrawn
-- Only numeric columns and ID, so that the unqualified column names of the searches (書名かな, 生徒番号 …)
-- stay unambiguous.
-- -----------------------------------------------------------------------------------------------------
CREATE VIEW Ｑ＿貸出可能冊数 AS
SELECT Ｔ＿図書.ID,
       SUM(CASE WHEN ISNULL(Ｔ＿図書.除籍フラグ, 0) = 0 AND ISNULL(Ｔ＿図書.不明図書フラグ, 0) = 0
                THEN 1 ELSE 0 END) AS 蔵書数,
       SUM(CASE WHEN Ｑ＿蔵書_貸出中.登録番号 IS NULL THEN 0 ELSE 1 END) AS 貸出冊数,
       SUM(CASE WHEN ISNULL(Ｔ＿図書.除籍フラグ, 0) = 0 AND ISNULL(Ｔ＿図書.不明図書フラグ, 0) = 0
                 AND ISNULL(Ｔ＿図書.帯出禁止フラグ, 0) = 0 AND Ｑ＿蔵書_貸出中.登録番号 IS NULL
                THEN 1 ELSE 0 END) AS 貸出可能冊数,
       SUM(CASE WHEN ISNULL(Ｔ＿図書.帯出禁止フラグ, 0) = 1 THEN 1 ELSE 0 END) AS 帯出禁止カウント,
       SUM(CASE WHEN ISNULL(Ｔ＿図書.不明図書フラグ, 0) = 1 THEN 1 ELSE 0 END) AS 不明カウント,
       SUM(CASE WHEN ISNULL(Ｔ＿図書.除籍フラグ, 0) = 1 THEN 1 ELSE 0 END) AS 除籍カウント
FROM Ｔ＿図書 LEFT JOIN Ｑ＿蔵書_貸出中 ON Ｔ＿図書.登録番号 = Ｑ＿蔵書_貸出中.登録番号
GROUP BY Ｔ＿図書.ID;
GO
