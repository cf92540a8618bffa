' Builds Transact-SQL scripts, as strings, for one logging procedure and three triggers that keep
' summary balance tables in step with detail rows. Each function appends lines through ML, which
' indents with tabs and ends every line with CRLF, and returns one complete CREATE statement. The
' caller must run each statement as its own batch. SAF_DCurBalance reacts to DDStoreDRow changes:
' it updates per-store totals and moves reservation totals between stores. SAF_DCurDRStockReserve
' reacts to DRStockReserveRel changes by reading the linked DDStoreDRow rows, and
' SAF_DCurPosBalance keeps per-position totals for DOPositionRow. All three triggers first reverse
' the old image in deleted, then apply the new image in inserted.
Option Compare Text
Option Strict On
Option Explicit On


''' <summary>
''' The module holds only functions and no fields, so nothing is shared between calls; every call
''' rebuilds its script from an empty string.
''' </summary>
Module SQLStoredProcs

#Region "DB Stored Procedures"

    ''' <summary>
    ''' Returns the CREATE PROCEDURE text for dbo.SAF_Log, which writes one SAFLog row per call. The
    ''' procedure has seven parameters and maps them onto eight columns, the eighth being the
    ''' server-supplied timestamp.
    ''' </summary>
    Public Function SProc_Log() As String
        Dim lSQL As String
        lSQL = ""

        ' SQL Server requires CREATE PROCEDURE to be the first statement of its batch, so this
        ' text must be executed alone and not joined to other statements.
        lSQL += ML("Create Procedure dbo.SAF_Log", 0)
        lSQL += ML("(", 1)
        lSQL += ML("@UserID int,", 1)
        lSQL += ML("@Action int,", 1)
        lSQL += ML("@Description ntext,", 1)
        lSQL += ML("@SAFType nvarchar(255),", 1)
        lSQL += ML("@RecID int,", 1)
        lSQL += ML("@Name nvarchar(255),", 1)
        ' The last parameter has no trailing comma because T-SQL rejects a comma before the
        ' closing parenthesis.
        lSQL += ML("@DocDate datetime", 1)
        lSQL += ML(")", 1)
        lSQL += ML("As", 0)
        ' Suppresses the "rows affected" message from the insert, so callers reading results do
        ' not receive an extra count.
        lSQL += ML("set nocount on", 1)
        lSQL += ML("insert into SAFLog (TS, Action, Description, SAFType, RecID, Name, DocDate, IDSAFUser)", 1)
        ' TS comes from getdate() on the server, not from a parameter. @UserID is stored in
        ' IDSAFUser, so the column order here differs from the parameter order above.
        lSQL += ML("values (getdate(), @Action, @Description, @SAFType, @RecID, @Name, @DocDate, @UserID)", 2)
        lSQL += ML("", 0)
        ' The empty ML call before this line adds only a line break, giving a blank line inside
        ' the procedure body.
        lSQL += ML("Return", 1)

        Return lSQL
    End Function


#End Region

#Region "DB Triggers"

    ''' <summary>
    ''' Returns the CREATE TRIGGER text for DDStoreDRow. A row adds stock to IDReceiverStore and
    ''' removes it from IDSenderStore. DealState picks the bucket: '' goes to Quantity, 'R' to
    ''' RQuantity and 'P' to PQuantity, with matching Alt columns. Rows with ArticleType 'S' are
    ''' ignored for DCurBalanceStore. A second block moves DRStockReserveRel quantities in
    ''' DCurDRStockReserve when stores or states change.
    ''' </summary>
    Public Function SAF_DCurBalance() As String
        Dim lSQL As String
        lSQL = ""

        lSQL += ML("CREATE TRIGGER SAF_DCurBalance", 0)
        lSQL += ML("ON DDStoreDRow", 0)
        lSQL += ML("FOR INSERT, UPDATE, DELETE", 0)
        lSQL += ML("AS", 0)
        lSQL += ML("", 0)
        lSQL += ML("BEGIN", 0)
        ' @Cnt keeps the affected row count, @C only receives the count from the locking query,
        ' @UpdateNeeded gates the balance work, and @AltQUsed switches alternative quantities on
        ' or off.
        lSQL += ML("DECLARE @Cnt integer", 0)
        lSQL += ML("DECLARE @C integer", 0)
        lSQL += ML("DECLARE @UpdateNeeded tinyint", 0)
        lSQL += ML("DECLARE @AltQUsed tinyint", 0)
        lSQL += ML("", 0)
        ' @@ROWCOUNT must be read as the first statement, because SET NOCOUNT ON and other SET
        ' statements reset it to 0.
        lSQL += ML("SET @Cnt = @@ROWCOUNT", 0)
        lSQL += ML("SET NOCOUNT ON", 0)

        ' A statement that touched no rows still fires the trigger. This guard skips all work in
        ' that case, since inserted and deleted are then empty.
        lSQL += ML("IF @Cnt > 0", 0)
        lSQL += ML("BEGIN", 1)
        ' UPDATE(column) is true for every column on INSERT, but only for SET-listed columns on
        ' UPDATE. For example, an UPDATE that only changes a text column leaves every test false
        ' and reaches RETURN, so no balance is touched.
        lSQL += ML("IF UPDATE(IDReceiverStore) OR UPDATE(IDSenderStore) OR UPDATE(DealState)", 1)
        lSQL += ML("OR UPDATE(BaseQuantity) OR UPDATE(Cost) OR UPDATE(CostRef)", 2)
        lSQL += ML("OR UPDATE(AltQuantity)", 2)
        lSQL += ML("OR UPDATE(IDGRArticle) OR UPDATE(ArticleType)", 2)
        ' UPDATE() does not report columns for a DELETE, so an empty inserted table is what lets
        ' deletes through to the reversal code.
        lSQL += ML("OR NOT EXISTS (SELECT 1 FROM inserted)", 2)
        lSQL += ML("", 2)
        lSQL += ML("SET @UpdateNeeded = 1", 2)
        lSQL += ML("ELSE", 1)
        lSQL += ML("RETURN", 2)
        lSQL += ML("", 1)
        lSQL += ML("IF @UpdateNeeded = 1", 1)
        lSQL += ML("BEGIN", 2)
        ' Max with IsNull turns a missing SAFOption row into 0. When the value is 0, every Alt
        ' column written below is forced to 0 instead of being summed.
        lSQL += ML("SELECT @AltQUsed = IsNull(Max(OptValue), 0)", 2)
        lSQL += ML("FROM SAFOption", 3)
        lSQL += ML("WHERE Category = N'DRStore' AND Name = N'CountAlternativeQuantity'", 3)
        lSQL += ML("", 2)
        ' The count is not the point: UPDLOCK takes update locks on every reservation and store
        ' balance row this statement will change, before any row is modified. Two concurrent
        ' statements on the same article and store then queue here instead of interleaving their
        ' read-modify-write updates.
        lSQL += ML("SELECT @C = Count(*)", 2)
        lSQL += ML("FROM (", 2)
        lSQL += ML("SELECT ID", 3)
        lSQL += ML("FROM DCurDRStockReserve WITH (UPDLOCK)", 4)
        lSQL += ML("WHERE IDDRStockReserve In (", 4)
        lSQL += ML("SELECT X.IDDRStockReserve", 5)
        lSQL += ML("FROM inserted A INNER JOIN DRStockReserveRel X ON A.ID = X.IDDDStoreDRow", 5)
        lSQL += ML("UNION ALL SELECT X.IDDRStockReserve", 5)
        lSQL += ML("FROM deleted A INNER JOIN DRStockReserveRel X ON A.ID = X.IDDDStoreDRow", 5)
        lSQL += ML(")", 4)
        lSQL += ML("UNION ALL SELECT D.ID", 3)
        lSQL += ML("FROM DCurBalanceStore D WITH (UPDLOCK)", 4)
        lSQL += ML("INNER JOIN inserted I ON D.IDGRArticle = I.IDGRArticle", 4)
        lSQL += ML("AND (D.IDDRStore = I.IDReceiverStore OR D.IDDRStore = I.IDSenderStore)", 5)
        lSQL += ML("UNION ALL SELECT D.ID", 3)
        lSQL += ML("FROM DCurBalanceStore D WITH (UPDLOCK)", 4)
        lSQL += ML("INNER JOIN deleted E ON D.IDGRArticle = E.IDGRArticle", 4)
        lSQL += ML("AND (D.IDDRStore = E.IDReceiverStore OR D.IDDRStore = E.IDSenderStore)", 5)
        lSQL += ML(") Z", 3)
        lSQL += ML("END", 2)
        lSQL += ML("", 1)

        lSQL += ML("-- reduce balance", 1)
        ' On UPDATE, deleted holds the old images and inserted the new ones. Reversing old before
        ' applying new lets an edit net out. For example, changing BaseQuantity from 5 to 8 for
        ' receiver store S gives -5, then +8, so S gains 3.
        lSQL += ML("IF EXISTS (SELECT 1 FROM deleted) AND @UpdateNeeded = 1", 1)
        lSQL += ML("BEGIN", 2)
        lSQL += ML("-- faster query for 1 row", 2)
        ' With exactly one affected row, deleted has one row, so the scalar subquery in the IF is
        ' valid and the update can join deleted directly without grouping.
        lSQL += ML("IF @Cnt = 1", 2)
        lSQL += ML("BEGIN", 3)
        lSQL += ML("IF (SELECT IDReceiverStore FROM deleted) Is Not Null", 3)
        lSQL += ML("UPDATE A", 4)
        ' Worked case: a deleted row with DealState '' and BaseQuantity 5, Cost 50 lowers the
        ' receiver's Quantity by 5 and AmountBase by 50. With DealState 'R', only RQuantity drops
        ' by 5, and both amounts stay unchanged.
        lSQL += ML("SET Quantity = A.Quantity - (Case When B.DealState = '' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("RQuantity = A.RQuantity - (Case When B.DealState = 'R' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("PQuantity = A.PQuantity - (Case When B.DealState = 'P' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("AltQuantity = Case When @AltQUsed = 0 Then 0 Else A.AltQuantity - (Case When B.DealState = '' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("RAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.RAltQuantity - (Case When B.DealState = 'R' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("PAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.PAltQuantity - (Case When B.DealState = 'P' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("AmountBase = A.AmountBase - (Case When B.DealState = '' Then B.Cost Else 0 End),", 5)
        lSQL += ML("AmountRef = A.AmountRef - (Case When B.DealState = '' Then B.CostRef Else 0 End)", 5)
        lSQL += ML("FROM DCurBalanceStore A INNER JOIN deleted B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDReceiverStore", 5)
        lSQL += ML("WHERE B.ArticleType <> 'S'", 5)

        lSQL += ML("", 3)
        ' Reversal works in the opposite direction for the sender: stock it gave away is added
        ' back. If the row had no sender, the IF skips the update entirely.
        lSQL += ML("IF (SELECT IDSenderStore FROM deleted) Is Not Null", 3)
        lSQL += ML("UPDATE A", 4)
        lSQL += ML("SET Quantity = A.Quantity + (Case When B.DealState = '' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("RQuantity = A.RQuantity + (Case When B.DealState = 'R' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("PQuantity = A.PQuantity + (Case When B.DealState = 'P' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("AltQuantity = Case When @AltQUsed = 0 Then 0 Else A.AltQuantity + (Case When B.DealState = '' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("RAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.RAltQuantity + (Case When B.DealState = 'R' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("PAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.PAltQuantity + (Case When B.DealState = 'P' Then B.AltQuantity Else 0 End) End,", 5)
        ' Amounts differ by side. The sender side moves Cost and CostRef for every DealState
        ' except 'P', while the receiver side moves them only for ''. So an 'R' row with Cost 30
        ' changes the sender's AmountBase by 30 and leaves the receiver's unchanged.
        lSQL += ML("AmountBase = A.AmountBase + (Case When B.DealState <> 'P' Then B.Cost Else 0 End),", 5)
        lSQL += ML("AmountRef = A.AmountRef + (Case When B.DealState <> 'P' Then B.CostRef Else 0 End)", 5)
        lSQL += ML("FROM DCurBalanceStore A INNER JOIN deleted B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDSenderStore", 5)
        lSQL += ML("WHERE B.ArticleType <> 'S'", 5)
        lSQL += ML("END", 3)
        lSQL += ML("ELSE", 2)
        lSQL += ML("BEGIN", 3)
        ' For many rows, deleted is first summed per article and store. UPDATE with FROM changes
        ' each target row once even when several source rows match it, so unsummed rows would be
        ' lost. For example, two rows of 3 and 4 for the same pair become one source row of 7.
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 4)
        lSQL += ML("RQuantity = A.RQuantity - B.RQuantity,", 4)
        lSQL += ML("PQuantity = A.PQuantity - B.PQuantity,", 4)
        lSQL += ML("AltQuantity = Case When @AltQUsed = 0 Then 0 Else A.AltQuantity - B.AltQuantity End,", 4)
        lSQL += ML("RAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.RAltQuantity - B.RAltQuantity End,", 4)
        lSQL += ML("PAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.PAltQuantity - B.PAltQuantity End,", 4)
        lSQL += ML("AmountBase = A.AmountBase - B.Cost,", 4)
        lSQL += ML("AmountRef = A.AmountRef - B.CostRef", 4)
        lSQL += ML("FROM DCurBalanceStore A INNER JOIN", 4)
        lSQL += ML("(SELECT IDGRArticle, IDReceiverStore,", 4)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then BaseQuantity Else 0 End), 0) AS Quantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'R' Then BaseQuantity Else 0 End), 0) AS RQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'P' Then BaseQuantity Else 0 End), 0) AS PQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then AltQuantity Else 0 End), 0) AS AltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'R' Then AltQuantity Else 0 End), 0) AS RAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'P' Then AltQuantity Else 0 End), 0) AS PAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then Cost Else 0 End), 0) AS Cost,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then CostRef Else 0 End), 0) AS CostRef", 5)
        lSQL += ML("FROM deleted WHERE ArticleType <> 'S'", 5)
        ' Rows with a NULL IDReceiverStore form a NULL group, and that group matches no
        ' DCurBalanceStore row in the join, so those rows change nothing here.
        lSQL += ML("GROUP BY IDGRArticle, IDReceiverStore) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDReceiverStore", 4)

        lSQL += ML("", 3)
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 4)
        lSQL += ML("RQuantity = A.RQuantity + B.RQuantity,", 4)
        lSQL += ML("PQuantity = A.PQuantity + B.PQuantity,", 4)
        lSQL += ML("AltQuantity = Case When @AltQUsed = 0 Then 0 Else A.AltQuantity + B.AltQuantity End,", 4)
        lSQL += ML("RAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.RAltQuantity + B.RAltQuantity End,", 4)
        lSQL += ML("PAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.PAltQuantity + B.PAltQuantity End,", 4)
        lSQL += ML("AmountBase = A.AmountBase + B.Cost,", 4)
        lSQL += ML("AmountRef = A.AmountRef + B.CostRef", 4)
        lSQL += ML("FROM DCurBalanceStore A INNER JOIN", 4)
        lSQL += ML("(SELECT IDGRArticle, IDSenderStore,", 4)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then BaseQuantity Else 0 End), 0) AS Quantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'R' Then BaseQuantity Else 0 End), 0) AS RQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'P' Then BaseQuantity Else 0 End), 0) AS PQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then AltQuantity Else 0 End), 0) AS AltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'R' Then AltQuantity Else 0 End), 0) AS RAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'P' Then AltQuantity Else 0 End), 0) AS PAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState <> 'P' Then Cost Else 0 End), 0) AS Cost,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState <> 'P' Then CostRef Else 0 End), 0) AS CostRef", 5)
        lSQL += ML("FROM deleted WHERE ArticleType <> 'S'", 5)
        lSQL += ML("GROUP BY IDGRArticle, IDSenderStore) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDSenderStore", 4)
        lSQL += ML("END", 3)
        lSQL += ML("END", 2)

        ' Applies the new images in inserted. This runs for INSERT, and for UPDATE after the
        ' reversal above.
        lSQL += ML("IF EXISTS (SELECT 1 FROM inserted) AND @UpdateNeeded = 1", 1)
        lSQL += ML("BEGIN", 2)
        lSQL += ML("-- insert missing rows", 2)
        ' Zero rows are created first because the later updates use inner joins. Without a target
        ' row, the quantities of a new article and store pair would be silently dropped. DISTINCT
        ' avoids duplicates when several inserted rows share a pair, and Not Exists skips pairs
        ' that already exist.
        lSQL += ML("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity, AmountBase, AmountRef)", 2)
        lSQL += ML("SELECT DISTINCT IDGRArticle, IDReceiverStore, 0, 0, 0, 0, 0, 0, 0, 0", 3)
        lSQL += ML("FROM inserted A WHERE A.ArticleType <> 'S' AND A.IDReceiverStore Is Not Null", 3)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurBalanceStore X", 3)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle AND A.IDReceiverStore = X.IDDRStore)", 4)

        lSQL += ML("", 2)
        lSQL += ML("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity, AmountBase, AmountRef)", 2)
        lSQL += ML("SELECT DISTINCT IDGRArticle, IDSenderStore, 0, 0, 0, 0, 0, 0, 0, 0", 3)
        lSQL += ML("FROM inserted A WHERE A.ArticleType <> 'S' AND A.IDSenderStore Is Not Null", 3)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurBalanceStore X", 3)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle AND A.IDSenderStore = X.IDDRStore)", 4)

        lSQL += ML("", 2)
        lSQL += ML("-- faster query for 1 row", 2)
        lSQL += ML("IF @Cnt = 1", 2)
        lSQL += ML("BEGIN", 3)
        ' This is the single-row path again, now adding to the receiver. The zero rows created
        ' above guarantee that a target row exists.
        lSQL += ML("IF (SELECT IDReceiverStore FROM inserted) Is Not Null", 3)
        lSQL += ML("UPDATE A", 4)
        lSQL += ML("SET Quantity = A.Quantity + (Case When B.DealState = '' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("RQuantity = A.RQuantity + (Case When B.DealState = 'R' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("PQuantity = A.PQuantity + (Case When B.DealState = 'P' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("AltQuantity = Case When @AltQUsed = 0 Then 0 Else A.AltQuantity + (Case When B.DealState = '' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("RAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.RAltQuantity + (Case When B.DealState = 'R' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("PAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.PAltQuantity + (Case When B.DealState = 'P' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("AmountBase = A.AmountBase + (Case When B.DealState = '' Then B.Cost Else 0 End),", 5)
        lSQL += ML("AmountRef = A.AmountRef + (Case When B.DealState = '' Then B.CostRef Else 0 End)", 5)
        lSQL += ML("FROM DCurBalanceStore A INNER JOIN inserted B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDReceiverStore", 5)
        lSQL += ML("WHERE B.ArticleType <> 'S'", 5)

        lSQL += ML("", 3)
        lSQL += ML("IF (SELECT IDSenderStore FROM inserted) Is Not Null", 3)
        lSQL += ML("UPDATE A", 4)
        ' The sender loses what the receiver gained. For example, one inserted row of 10 units
        ' with DealState '' moves 10 from the sender's Quantity to the receiver's Quantity.
        lSQL += ML("SET Quantity = A.Quantity - (Case When B.DealState = '' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("RQuantity = A.RQuantity - (Case When B.DealState = 'R' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("PQuantity = A.PQuantity - (Case When B.DealState = 'P' Then B.BaseQuantity Else 0 End),", 5)
        lSQL += ML("AltQuantity = Case When @AltQUsed = 0 Then 0 Else A.AltQuantity - (Case When B.DealState = '' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("RAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.RAltQuantity - (Case When B.DealState = 'R' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("PAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.PAltQuantity - (Case When B.DealState = 'P' Then B.AltQuantity Else 0 End) End,", 5)
        lSQL += ML("AmountBase = A.AmountBase - (Case When B.DealState <> 'P' Then B.Cost Else 0 End),", 5)
        lSQL += ML("AmountRef = A.AmountRef - (Case When B.DealState <> 'P' Then B.CostRef Else 0 End)", 5)
        lSQL += ML("FROM DCurBalanceStore A INNER JOIN inserted B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDSenderStore", 5)
        lSQL += ML("WHERE B.ArticleType <> 'S'", 5)
        lSQL += ML("END", 3)
        lSQL += ML("ELSE", 2)
        lSQL += ML("BEGIN", 3)
        ' This grouped form is the multi-row counterpart of the single-row updates above. It uses
        ' the same sums and the same Cost rules per side, for the same one-update-per-target
        ' reason.
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 4)
        lSQL += ML("RQuantity = A.RQuantity + B.RQuantity,", 4)
        lSQL += ML("PQuantity = A.PQuantity + B.PQuantity,", 4)
        lSQL += ML("AltQuantity = Case When @AltQUsed = 0 Then 0 Else A.AltQuantity + B.AltQuantity End,", 4)
        lSQL += ML("RAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.RAltQuantity + B.RAltQuantity End,", 4)
        lSQL += ML("PAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.PAltQuantity + B.PAltQuantity End,", 4)
        lSQL += ML("AmountBase = A.AmountBase + B.Cost,", 4)
        lSQL += ML("AmountRef = A.AmountRef + B.CostRef", 4)
        lSQL += ML("FROM DCurBalanceStore A INNER JOIN", 4)
        lSQL += ML("(SELECT IDGRArticle, IDReceiverStore,", 4)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then BaseQuantity Else 0 End), 0) AS Quantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'R' Then BaseQuantity Else 0 End), 0) AS RQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'P' Then BaseQuantity Else 0 End), 0) AS PQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then AltQuantity Else 0 End), 0) AS AltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'R' Then AltQuantity Else 0 End), 0) AS RAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'P' Then AltQuantity Else 0 End), 0) AS PAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then Cost Else 0 End), 0) AS Cost,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then CostRef Else 0 End), 0) AS CostRef", 5)
        lSQL += ML("FROM inserted WHERE ArticleType <> 'S'", 5)
        lSQL += ML("GROUP BY IDGRArticle, IDReceiverStore) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDReceiverStore", 4)

        lSQL += ML("", 3)
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 4)
        lSQL += ML("RQuantity = A.RQuantity - B.RQuantity,", 4)
        lSQL += ML("PQuantity = A.PQuantity - B.PQuantity,", 4)
        lSQL += ML("AltQuantity = Case When @AltQUsed = 0 Then 0 Else A.AltQuantity - B.AltQuantity End,", 4)
        lSQL += ML("RAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.RAltQuantity - B.RAltQuantity End,", 4)
        lSQL += ML("PAltQuantity = Case When @AltQUsed = 0 Then 0 Else A.PAltQuantity - B.PAltQuantity End,", 4)
        lSQL += ML("AmountBase = A.AmountBase - B.Cost,", 4)
        lSQL += ML("AmountRef = A.AmountRef - B.CostRef", 4)
        lSQL += ML("FROM DCurBalanceStore A INNER JOIN", 4)
        lSQL += ML("(SELECT IDGRArticle, IDSenderStore,", 4)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then BaseQuantity Else 0 End), 0) AS Quantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'R' Then BaseQuantity Else 0 End), 0) AS RQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'P' Then BaseQuantity Else 0 End), 0) AS PQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = '' Then AltQuantity Else 0 End), 0) AS AltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'R' Then AltQuantity Else 0 End), 0) AS RAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState = 'P' Then AltQuantity Else 0 End), 0) AS PAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState <> 'P' Then Cost Else 0 End), 0) AS Cost,", 5)
        lSQL += ML("IsNull(Sum(Case When DealState <> 'P' Then CostRef Else 0 End), 0) AS CostRef", 5)
        lSQL += ML("FROM inserted WHERE ArticleType <> 'S'", 5)
        lSQL += ML("GROUP BY IDGRArticle, IDSenderStore) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDSenderStore", 4)
        lSQL += ML("END", 3)
        lSQL += ML("END", 2)
        lSQL += ML("", 1)

        ' Reservation totals are rebuilt only while DRStockReserve has rows. For an INSERT,
        ' deleted is empty, but UPDATE() reports every column, so inserts still pass the second
        ' test.
        lSQL += ML("IF EXISTS (SELECT 1 FROM DRStockReserve) AND (EXISTS (SELECT 1 FROM deleted)", 1)
        lSQL += ML("OR (UPDATE(IDReceiverStore) OR UPDATE(IDSenderStore) OR UPDATE(DealState)))", 2)
        lSQL += ML("", 2)
        lSQL += ML("BEGIN", 2)
        lSQL += ML("-- quantity changes are handled in SAF_DCurDRStockReserve trigger", 2)
        lSQL += ML("", 2)
        ' Zero rows for the old receiver and sender stores, keyed by article, store and
        ' reservation, let the subtracting and adding-back updates below find a target.
        lSQL += ML("INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity)", 2)
        lSQL += ML("SELECT DISTINCT A.IDGRArticle, A.IDReceiverStore, B.IDDRStockReserve, 0, 0, 0, 0, 0, 0", 3)
        lSQL += ML("FROM deleted A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow", 3)
        lSQL += ML("WHERE A.IDReceiverStore Is Not Null", 3)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurDRStockReserve X", 3)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle And A.IDReceiverStore = X.IDDRStore", 4)
        lSQL += ML("AND B.IDDRStockReserve = X.IDDRStockReserve)", 5)

        lSQL += ML("", 2)
        lSQL += ML("INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity)", 2)
        lSQL += ML("SELECT DISTINCT A.IDGRArticle, A.IDSenderStore, B.IDDRStockReserve, 0, 0, 0, 0, 0, 0", 3)
        lSQL += ML("FROM deleted A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow", 3)
        lSQL += ML("WHERE A.IDSenderStore Is Not Null", 3)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurDRStockReserve X", 3)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle And A.IDSenderStore = X.IDDRStore", 4)
        lSQL += ML("AND B.IDDRStockReserve = X.IDDRStockReserve)", 5)
        lSQL += ML("", 2)

        ' The same zero-row creation is done for the new stores taken from inserted, so the
        ' quantities added next have a row to land in.
        lSQL += ML("IF EXISTS (SELECT 1 FROM inserted)", 2)
        lSQL += ML("BEGIN", 3)
        lSQL += ML("INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity)", 3)
        lSQL += ML("SELECT DISTINCT A.IDGRArticle, A.IDReceiverStore, B.IDDRStockReserve, 0, 0, 0, 0, 0, 0", 4)
        lSQL += ML("FROM inserted A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow", 4)
        lSQL += ML("WHERE A.IDReceiverStore Is Not Null", 4)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurDRStockReserve X", 4)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle And A.IDReceiverStore = X.IDDRStore", 5)
        lSQL += ML("AND B.IDDRStockReserve = X.IDDRStockReserve)", 6)
        lSQL += ML("", 3)
        lSQL += ML("INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity)", 3)
        lSQL += ML("SELECT DISTINCT A.IDGRArticle, A.IDSenderStore, B.IDDRStockReserve, 0, 0, 0, 0, 0, 0", 4)
        lSQL += ML("FROM inserted A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow", 4)
        lSQL += ML("WHERE A.IDSenderStore Is Not Null", 4)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurDRStockReserve X", 4)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle And A.IDSenderStore = X.IDDRStore", 5)
        lSQL += ML("AND B.IDDRStockReserve = X.IDDRStockReserve)", 6)
        lSQL += ML("END", 3)

        lSQL += ML("", 2)
        lSQL += ML("-- delete quantities from old warehouses", 2)
        lSQL += ML("IF EXISTS (SELECT 1 FROM deleted)", 2)
        lSQL += ML("BEGIN", 3)
        lSQL += ML("-- pre-reserved quantities are never used in receiver stores", 3)
        ' Quantities here come from DRStockReserveRel, not from BaseQuantity. The receiver-side
        ' sums leave out PQuantity and PAltQuantity, while the sender side below moves all three
        ' states.
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 4)
        lSQL += ML("RQuantity = A.RQuantity - B.RQuantity,", 5)
        lSQL += ML("AltQuantity = A.AltQuantity - B.AltQuantity,", 5)
        lSQL += ML("RAltQuantity = A.RAltQuantity - B.RAltQuantity", 5)
        lSQL += ML("FROM DCurDRStockReserve A INNER JOIN", 4)
        lSQL += ML("(SELECT B1.IDGRArticle, B1.IDReceiverStore, C1.IDDRStockReserve,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.Quantity Else 0 End), 0) AS Quantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.Quantity Else 0 End), 0) AS RQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.AltQuantity Else 0 End), 0) AS AltQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.AltQuantity Else 0 End), 0) AS RAltQuantity", 6)
        ' This join needs the DRStockReserveRel rows to still exist. That is why it runs before
        ' the delete of those rows at the end of the trigger.
        lSQL += ML("FROM deleted B1 INNER JOIN DRStockReserveRel C1 ON C1.IDDDStoreDRow = B1.ID", 6)
        lSQL += ML("GROUP BY B1.IDGRArticle, B1.IDReceiverStore, C1.IDDRStockReserve) B", 6)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDReceiverStore", 5)
        lSQL += ML("AND A.IDDRStockReserve = B.IDDRStockReserve", 6)

        lSQL += ML("", 3)
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 4)
        lSQL += ML("RQuantity = A.RQuantity + B.RQuantity,", 5)
        lSQL += ML("PQuantity = A.PQuantity + B.PQuantity,", 5)
        lSQL += ML("AltQuantity = A.AltQuantity + B.AltQuantity,", 5)
        lSQL += ML("RAltQuantity = A.RAltQuantity + B.RAltQuantity,", 5)
        lSQL += ML("PAltQuantity = A.PAltQuantity + B.PAltQuantity", 5)
        lSQL += ML("FROM DCurDRStockReserve A INNER JOIN", 4)
        lSQL += ML("(SELECT B1.IDGRArticle, B1.IDSenderStore, C1.IDDRStockReserve,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.Quantity Else 0 End), 0) AS Quantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.Quantity Else 0 End), 0) AS RQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'P' Then C1.Quantity Else 0 End), 0) AS PQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.AltQuantity Else 0 End), 0) AS AltQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.AltQuantity Else 0 End), 0) AS RAltQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'P' Then C1.AltQuantity Else 0 End), 0) AS PAltQuantity", 6)
        lSQL += ML("FROM deleted B1 INNER JOIN DRStockReserveRel C1 ON C1.IDDDStoreDRow = B1.ID", 6)
        lSQL += ML("GROUP BY B1.IDGRArticle, B1.IDSenderStore, C1.IDDRStockReserve) B", 6)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDSenderStore", 5)
        lSQL += ML("AND A.IDDRStockReserve = B.IDDRStockReserve", 6)
        lSQL += ML("END", 3)

        lSQL += ML("", 2)
        lSQL += ML("-- add quantities to new warehouses", 2)
        lSQL += ML("IF EXISTS (SELECT 1 FROM inserted)", 2)
        lSQL += ML("BEGIN", 3)
        ' Worked case: an update changes DealState from '' to 'R' on a row whose reservation link
        ' carries Quantity 4. The old image took 4 off the receiver's Quantity, and this adds 4 to
        ' its RQuantity.
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 4)
        lSQL += ML("RQuantity = A.RQuantity + B.RQuantity,", 5)
        lSQL += ML("AltQuantity = A.AltQuantity + B.AltQuantity,", 5)
        lSQL += ML("RAltQuantity = A.RAltQuantity + B.RAltQuantity", 5)
        lSQL += ML("FROM DCurDRStockReserve A INNER JOIN", 4)
        lSQL += ML("(SELECT B1.IDGRArticle, B1.IDReceiverStore, C1.IDDRStockReserve,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.Quantity Else 0 End), 0) AS Quantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.Quantity Else 0 End), 0) AS RQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.AltQuantity Else 0 End), 0) AS AltQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.AltQuantity Else 0 End), 0) AS RAltQuantity", 6)
        lSQL += ML("FROM inserted B1 INNER JOIN DRStockReserveRel C1 ON C1.IDDDStoreDRow = B1.ID", 6)
        lSQL += ML("GROUP BY B1.IDGRArticle, B1.IDReceiverStore, C1.IDDRStockReserve) B", 6)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDReceiverStore", 5)
        lSQL += ML("AND A.IDDRStockReserve = B.IDDRStockReserve", 6)

        lSQL += ML("", 3)
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 4)
        lSQL += ML("RQuantity = A.RQuantity - B.RQuantity,", 5)
        lSQL += ML("PQuantity = A.PQuantity - B.PQuantity,", 5)
        lSQL += ML("AltQuantity = A.AltQuantity - B.AltQuantity,", 5)
        lSQL += ML("RAltQuantity = A.RAltQuantity - B.RAltQuantity,", 5)
        lSQL += ML("PAltQuantity = A.PAltQuantity - B.PAltQuantity", 5)
        lSQL += ML("FROM DCurDRStockReserve A INNER JOIN", 4)
        lSQL += ML("(SELECT B1.IDGRArticle, B1.IDSenderStore, C1.IDDRStockReserve,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.Quantity Else 0 End), 0) AS Quantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.Quantity Else 0 End), 0) AS RQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'P' Then C1.Quantity Else 0 End), 0) AS PQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.AltQuantity Else 0 End), 0) AS AltQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.AltQuantity Else 0 End), 0) AS RAltQuantity,", 6)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'P' Then C1.AltQuantity Else 0 End), 0) AS PAltQuantity", 6)
        lSQL += ML("FROM inserted B1 INNER JOIN DRStockReserveRel C1 ON C1.IDDDStoreDRow = B1.ID", 6)
        lSQL += ML("GROUP BY B1.IDGRArticle, B1.IDSenderStore, C1.IDDRStockReserve) B", 6)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDSenderStore", 5)
        lSQL += ML("AND A.IDDRStockReserve = B.IDDRStockReserve", 6)
        lSQL += ML("END", 3)

        lSQL += ML("", 2)
        lSQL += ML("-- delete 0 rows", 2)
        ' Rows whose six quantities are all zero are removed, but only for reservations touched by
        ' this statement. UNION removes duplicate reservation IDs from the list.
        lSQL += ML("DELETE FROM DCurDRStockReserve", 2)
        lSQL += ML("WHERE Quantity = 0 AND RQuantity = 0 AND PQuantity = 0 AND AltQuantity = 0 AND RAltQuantity = 0 AND PAltQuantity = 0", 3)
        lSQL += ML("AND IDDRStockReserve In (SELECT X.IDDRStockReserve", 4)
        lSQL += ML("FROM inserted A INNER JOIN DRStockReserveRel X ON A.ID = X.IDDDStoreDRow", 5)
        lSQL += ML("UNION SELECT X.IDDRStockReserve", 5)
        lSQL += ML("FROM deleted A INNER JOIN DRStockReserveRel X ON A.ID = X.IDDDStoreDRow)", 5)
        lSQL += ML("END", 2)
        lSQL += ML("", 1)

        lSQL += ML("-- delete referenced DRStockReserveRel rows", 1)
        ' Only a pure DELETE removes the linked DRStockReserveRel rows; an UPDATE keeps them. That
        ' delete fires SAF_DCurDRStockReserve when nested triggers run. Its joins to DDStoreDRow
        ' find no match for the rows already deleted, so the reversal done above is not repeated.
        lSQL += ML("IF EXISTS (SELECT 1 FROM deleted) AND Not EXISTS (SELECT 1 FROM inserted)", 1)
        lSQL += ML("DELETE FROM DRStockReserveRel", 2)
        lSQL += ML("WHERE IDDDStoreDRow In (SELECT ID FROM deleted)", 3)

        lSQL += ML("END", 1)
        lSQL += ML("END", 0)

        Return lSQL
    End Function

    ''' <summary>
    ''' Returns the CREATE TRIGGER text for DOPositionRow. It keeps DCurPosBalance per article,
    ''' position, batch and package. IDInPosition gains Quantity and PackageQuantity, and
    ''' IDOutPosition loses them. There is no DealState or ArticleType filtering.
    ''' </summary>
    Public Function SAF_DCurPosBalance() As String
        Dim lSQL As String
        lSQL = ""

        lSQL += ML("CREATE TRIGGER SAF_DCurPosBalance", 0)
        lSQL += ML("ON DOPositionRow", 0)
        lSQL += ML("FOR INSERT, UPDATE, DELETE", 0)
        lSQL += ML("AS", 0)
        lSQL += ML("", 0)
        lSQL += ML("BEGIN", 0)
        lSQL += ML("DECLARE @Cnt integer", 0)
        lSQL += ML("DECLARE @C integer", 0)
        lSQL += ML("DECLARE @UpdateNeeded tinyint", 0)
        lSQL += ML("", 0)
        lSQL += ML("SET @Cnt = @@ROWCOUNT", 0)
        lSQL += ML("SET NOCOUNT ON", 0)

        lSQL += ML("IF @Cnt > 0", 0)
        lSQL += ML("BEGIN", 1)
        ' Batch and IDDRPackage are part of the balance key, so changing either one moves quantity
        ' from one balance row to another.
        lSQL += ML("IF UPDATE(IDInPosition) OR UPDATE(IDOutPosition)", 1)
        lSQL += ML("OR UPDATE(Quantity) OR UPDATE(PackageQuantity)", 2)
        lSQL += ML("OR UPDATE(IDGRArticle) OR UPDATE(IDDRPackage)", 2)
        lSQL += ML("OR UPDATE(Batch)", 2)
        lSQL += ML("OR NOT EXISTS (SELECT 1 FROM inserted)", 2)
        lSQL += ML("", 2)
        lSQL += ML("SET @UpdateNeeded = 1", 2)
        lSQL += ML("ELSE", 1)
        lSQL += ML("RETURN", 2)
        lSQL += ML("", 1)
        ' This block locks DCurPosBalance rows with UPDLOCK before any change, like the other
        ' triggers. It matches on article and position only, so rows of every batch and package
        ' for those pairs are locked.
        lSQL += ML("SELECT @C = Count(*)", 1)
        lSQL += ML("FROM (", 1)
        lSQL += ML("SELECT D.ID", 2)
        lSQL += ML("FROM DCurPosBalance D WITH (UPDLOCK)", 3)
        lSQL += ML("INNER JOIN inserted I ON D.IDGRArticle = I.IDGRArticle", 3)
        lSQL += ML("AND (D.IDDRPosition = I.IDInPosition OR D.IDDRPosition = I.IDOutPosition)", 4)
        lSQL += ML("UNION ALL SELECT D.ID", 2)
        lSQL += ML("FROM DCurPosBalance D WITH (UPDLOCK)", 3)
        lSQL += ML("INNER JOIN deleted E ON D.IDGRArticle = E.IDGRArticle", 3)
        lSQL += ML("AND (D.IDDRPosition = E.IDInPosition OR D.IDDRPosition = E.IDOutPosition)", 4)
        lSQL += ML(") Z", 2)

        lSQL += ML("", 1)
        lSQL += ML("-- insert missing rows", 1)
        ' Unlike SAF_DCurBalance, missing rows are created for both the old and new images before
        ' any update. So reversing a deleted row always finds a target. DISTINCT collapses the
        ' four UNION ALL branches into one row per key.
        lSQL += ML("INSERT INTO DCurPosBalance (IDGRArticle, IDDRPosition, Batch, IDDRPackage, Quantity, PackageQuantity)", 1)
        lSQL += ML("SELECT DISTINCT IDGRArticle, IDDRPosition, Batch, IDDRPackage, 0, 0", 2)
        lSQL += ML("FROM (", 2)
        lSQL += ML("SELECT IDGRArticle, IDInPosition AS IDDRPosition, Batch, IDDRPackage", 3)
        lSQL += ML("FROM inserted WHERE IDInPosition Is Not Null", 3)
        lSQL += ML("UNION ALL", 3)
        lSQL += ML("SELECT IDGRArticle, IDOutPosition AS IDDRPosition, Batch, IDDRPackage", 3)
        lSQL += ML("FROM inserted WHERE IDOutPosition Is Not Null", 3)

        lSQL += ML("UNION ALL", 3)
        lSQL += ML("SELECT IDGRArticle, IDInPosition AS IDDRPosition, Batch, IDDRPackage", 3)
        lSQL += ML("FROM deleted WHERE IDInPosition Is Not Null", 3)
        lSQL += ML("UNION ALL", 3)
        lSQL += ML("SELECT IDGRArticle, IDOutPosition AS IDDRPosition, Batch, IDDRPackage", 3)
        lSQL += ML("FROM deleted WHERE IDOutPosition Is Not Null", 3)
        lSQL += ML(") A", 2)
        lSQL += ML("WHERE Not Exists (SELECT * FROM DCurPosBalance X", 2)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle AND A.IDDRPosition = X.IDDRPosition", 3)
        ' Packages are matched through isnull(...,0), so a NULL package matches a stored NULL
        ' package. Batch uses plain =, so a row with a NULL Batch matches no balance row.
        lSQL += ML("AND A.Batch = X.Batch AND isnull(A.IDDRPackage,0) = isnull(X.IDDRPackage,0))", 4)

        lSQL += ML("", 1)
        lSQL += ML("-- reduce balance", 1)
        lSQL += ML("IF EXISTS (SELECT 1 FROM deleted)", 1)
        lSQL += ML("BEGIN", 2)
        lSQL += ML("-- faster query for 1 row", 2)
        ' Single-row path: deleted holds one row, so the scalar IF subqueries are valid and no
        ' grouping is needed.
        lSQL += ML("IF @Cnt = 1", 2)
        lSQL += ML("BEGIN", 3)
        lSQL += ML("IF (SELECT IDInPosition FROM deleted) Is Not Null", 3)
        lSQL += ML("UPDATE A", 4)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 5)
        lSQL += ML("PackageQuantity = A.PackageQuantity - B.PackageQuantity", 6)
        lSQL += ML("FROM DCurPosBalance A INNER JOIN deleted B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRPosition = B.IDInPosition", 5)
        lSQL += ML("AND A.Batch = B.Batch AND isnull(A.IDDRPackage,0) = isnull(B.IDDRPackage,0)", 6)

        lSQL += ML("", 3)
        lSQL += ML("IF (SELECT IDOutPosition FROM deleted) Is Not Null", 3)
        lSQL += ML("UPDATE A", 4)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 5)
        lSQL += ML("PackageQuantity = A.PackageQuantity + B.PackageQuantity", 6)
        lSQL += ML("FROM DCurPosBalance A INNER JOIN deleted B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRPosition = B.IDOutPosition", 5)
        lSQL += ML("AND A.Batch = B.Batch AND isnull(A.IDDRPackage,0) = isnull(B.IDDRPackage,0)", 6)
        lSQL += ML("END", 3)
        lSQL += ML("ELSE", 2)
        lSQL += ML("BEGIN", 3)
        ' For many rows, the deleted rows are summed per article, in-position, batch and package,
        ' so each balance row is updated once with the total.
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 4)
        lSQL += ML("PackageQuantity = A.PackageQuantity - B.PackageQuantity", 5)
        lSQL += ML("FROM DCurPosBalance A INNER JOIN", 4)
        lSQL += ML("(SELECT IDGRArticle, IDInPosition, Batch, IDDRPackage,", 4)
        lSQL += ML("sum(Quantity) as Quantity, sum(PackageQuantity) as PackageQuantity", 6)
        lSQL += ML("FROM deleted", 5)
        lSQL += ML("GROUP BY IDGRArticle, IDInPosition, Batch, IDDRPackage) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRPosition = B.IDInPosition", 4)
        lSQL += ML("AND A.Batch = B.Batch AND isnull(A.IDDRPackage,0) = isnull(B.IDDRPackage,0)", 5)

        lSQL += ML("", 3)
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 4)
        lSQL += ML("PackageQuantity = A.PackageQuantity + B.PackageQuantity", 5)
        lSQL += ML("FROM DCurPosBalance A INNER JOIN", 4)
        lSQL += ML("(SELECT IDGRArticle, IDOutPosition, Batch, IDDRPackage,", 4)
        lSQL += ML("sum(Quantity) as Quantity, sum(PackageQuantity) as PackageQuantity", 6)
        lSQL += ML("FROM deleted", 5)
        lSQL += ML("GROUP BY IDGRArticle, IDOutPosition, Batch, IDDRPackage) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRPosition = B.IDOutPosition", 4)
        lSQL += ML("AND A.Batch = B.Batch AND isnull(A.IDDRPackage,0) = isnull(B.IDDRPackage,0)", 5)
        lSQL += ML("END", 3)
        lSQL += ML("END", 2)
        lSQL += ML("", 1)

        ' Applies the new images. For an UPDATE that moves 5 units from batch A to batch B, the
        ' balance for A first loses 5 above, then the balance for B gains 5 here.
        lSQL += ML("IF EXISTS (SELECT 1 FROM inserted)", 1)
        lSQL += ML("BEGIN", 2)
        lSQL += ML("", 2)
        lSQL += ML("-- faster query for 1 row", 2)
        lSQL += ML("IF @Cnt = 1", 2)
        lSQL += ML("BEGIN", 3)
        lSQL += ML("IF (SELECT IDInPosition FROM inserted) Is Not Null", 3)
        lSQL += ML("UPDATE A", 4)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 5)
        lSQL += ML("PackageQuantity = A.PackageQuantity + B.PackageQuantity", 6)
        lSQL += ML("FROM DCurPosBalance A INNER JOIN inserted B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRPosition = B.IDInPosition", 5)
        lSQL += ML("AND A.Batch = B.Batch AND isnull(A.IDDRPackage,0) = isnull(B.IDDRPackage,0)", 6)

        lSQL += ML("", 3)
        lSQL += ML("IF (SELECT IDOutPosition FROM inserted) Is Not Null", 3)
        lSQL += ML("UPDATE A", 4)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 5)
        lSQL += ML("PackageQuantity = A.PackageQuantity - B.PackageQuantity", 6)
        lSQL += ML("FROM DCurPosBalance A INNER JOIN inserted B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRPosition = B.IDOutPosition", 5)
        lSQL += ML("AND A.Batch = B.Batch AND isnull(A.IDDRPackage,0) = isnull(B.IDDRPackage,0)", 6)
        lSQL += ML("END", 3)
        lSQL += ML("ELSE", 2)
        lSQL += ML("BEGIN", 3)
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 4)
        lSQL += ML("PackageQuantity = A.PackageQuantity + B.PackageQuantity", 5)
        lSQL += ML("FROM DCurPosBalance A INNER JOIN", 4)
        lSQL += ML("(SELECT IDGRArticle, IDInPosition, Batch, IDDRPackage,", 4)
        lSQL += ML("sum(Quantity) as Quantity, sum(PackageQuantity) as PackageQuantity", 6)
        lSQL += ML("FROM inserted", 5)
        lSQL += ML("GROUP BY IDGRArticle, IDInPosition, Batch, IDDRPackage) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRPosition = B.IDInPosition", 4)
        lSQL += ML("AND A.Batch = B.Batch AND isnull(A.IDDRPackage,0) = isnull(B.IDDRPackage,0)", 5)

        lSQL += ML("", 3)
        lSQL += ML("UPDATE A", 3)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 4)
        lSQL += ML("PackageQuantity = A.PackageQuantity - B.PackageQuantity", 5)
        lSQL += ML("FROM DCurPosBalance A INNER JOIN", 4)
        lSQL += ML("(SELECT IDGRArticle, IDOutPosition, Batch, IDDRPackage,", 4)
        lSQL += ML("sum(Quantity) as Quantity, sum(PackageQuantity) as PackageQuantity", 6)
        lSQL += ML("FROM inserted", 5)
        lSQL += ML("GROUP BY IDGRArticle, IDOutPosition, Batch, IDDRPackage) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRPosition = B.IDOutPosition", 4)
        lSQL += ML("AND A.Batch = B.Batch AND isnull(A.IDDRPackage,0) = isnull(B.IDDRPackage,0)", 5)
        lSQL += ML("END", 3)
        lSQL += ML("END", 2)
        lSQL += ML("END", 1)
        lSQL += ML("", 0)

        ' This runs after the @Cnt block and clears balance rows whose Quantity and
        ' PackageQuantity are both 0. It matches only on article and position, so zero rows of any
        ' batch or package for those pairs are removed, including ones just created for a key that
        ' ended at zero.
        lSQL += ML("DELETE FROM DCurPosBalance", 0)
        lSQL += ML("WHERE ID IN (", 0)
        lSQL += ML("SELECT D.ID", 1)
        lSQL += ML("FROM DCurPosBalance D", 2)
        lSQL += ML("INNER JOIN inserted I ON D.IDGRArticle = I.IDGRArticle", 2)
        lSQL += ML("AND (D.IDDRPosition = I.IDInPosition OR D.IDDRPosition = I.IDOutPosition)", 3)
        lSQL += ML("UNION ALL SELECT D.ID", 1)
        lSQL += ML("FROM DCurPosBalance D", 2)
        lSQL += ML("INNER JOIN deleted E ON D.IDGRArticle = E.IDGRArticle", 2)
        lSQL += ML("AND (D.IDDRPosition = E.IDInPosition OR D.IDDRPosition = E.IDOutPosition)", 3)
        lSQL += ML(")", 1)
        lSQL += ML("AND Quantity=0 and PackageQuantity=0", 1)
        lSQL += ML("", 0)
        lSQL += ML("END", 0)

        Return lSQL
    End Function

    ''' <summary>
    ''' Returns the CREATE TRIGGER text for DRStockReserveRel. Article, stores and DealState are
    ''' read from the linked DDStoreDRow row as it is now, while quantities come from the
    ''' reservation row. Deleted links are reversed, inserted links applied, and reservations left
    ''' at zero are removed.
    ''' </summary>
    Public Function SAF_DCurDRStockReserve() As String
        Dim lSQL As String
        lSQL = ""

        lSQL += ML("CREATE TRIGGER SAF_DCurDRStockReserve", 0)
        lSQL += ML("ON DRStockReserveRel", 0)
        lSQL += ML("FOR INSERT, UPDATE, DELETE", 0)
        lSQL += ML("AS", 0)
        lSQL += ML("", 0)
        lSQL += ML("BEGIN", 0)
        lSQL += ML("DECLARE @Cnt integer", 0)
        lSQL += ML("DECLARE @C integer", 0)
        lSQL += ML("DECLARE @UpdateNeeded tinyint", 0)
        lSQL += ML("", 0)
        lSQL += ML("SET @Cnt = @@ROWCOUNT", 0)
        lSQL += ML("SET NOCOUNT ON", 0)
        lSQL += ML("", 0)
        lSQL += ML("IF @Cnt > 0", 0)
        lSQL += ML("BEGIN", 1)
        lSQL += ML("", 1)
        ' Only the link and quantity columns are tested. Store and state changes on DDStoreDRow
        ' are handled by the SAF_DCurBalance trigger, not here.
        lSQL += ML("IF UPDATE(IDDDStoreDRow) OR UPDATE(IDDRStockReserve) OR UPDATE(Quantity)", 1)
        lSQL += ML("OR UPDATE(AltQuantity)", 2)
        lSQL += ML("OR NOT EXISTS (SELECT 1 FROM inserted)", 2)
        lSQL += ML("", 2)
        lSQL += ML("SET @UpdateNeeded = 1", 2)
        lSQL += ML("ELSE", 1)
        lSQL += ML("RETURN", 2)
        lSQL += ML("", 1)
        lSQL += ML("IF @UpdateNeeded = 1", 1)
        ' Locks every DCurDRStockReserve row of the affected reservations, across all stores and
        ' articles, before they are updated.
        lSQL += ML("SELECT @C = Count(*)", 2)
        lSQL += ML("FROM (", 2)
        lSQL += ML("SELECT D.ID", 3)
        lSQL += ML("FROM DCurDRStockReserve D WITH (UPDLOCK)", 4)
        lSQL += ML("INNER JOIN inserted I ON D.IDDRStockReserve = I.IDDRStockReserve", 4)
        lSQL += ML("UNION ALL SELECT D.ID", 3)
        lSQL += ML("FROM DCurDRStockReserve D WITH (UPDLOCK)", 4)
        lSQL += ML("INNER JOIN deleted E ON D.IDDRStockReserve = E.IDDRStockReserve", 4)
        lSQL += ML(") Z", 3)

        lSQL += ML("", 1)
        lSQL += ML("-- reduce balance", 1)
        lSQL += ML("IF EXISTS (SELECT 1 FROM deleted) AND @UpdateNeeded = 1", 1)
        lSQL += ML("BEGIN", 2)

        ' Zero rows are needed before the subtractions below can land. Store and article come from
        ' DDStoreDRow, so a link to a missing DDStoreDRow row creates nothing.
        lSQL += ML("INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity)", 2)
        lSQL += ML("SELECT DISTINCT A.IDGRArticle, A.IDReceiverStore, B.IDDRStockReserve, 0, 0, 0, 0, 0, 0", 3)
        lSQL += ML("FROM DDStoreDRow A INNER JOIN deleted B ON A.ID = B.IDDDStoreDRow", 3)
        lSQL += ML("WHERE A.IDReceiverStore Is Not Null", 3)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurDRStockReserve X", 3)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle And A.IDReceiverStore = X.IDDRStore", 4)
        lSQL += ML("AND B.IDDRStockReserve = X.IDDRStockReserve)", 5)
        lSQL += ML("", 2)
        lSQL += ML("INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity)", 2)
        lSQL += ML("SELECT DISTINCT A.IDGRArticle, A.IDSenderStore, B.IDDRStockReserve, 0, 0, 0, 0, 0, 0", 3)
        lSQL += ML("FROM DDStoreDRow A INNER JOIN deleted B ON A.ID = B.IDDDStoreDRow", 3)
        lSQL += ML("WHERE A.IDSenderStore Is Not Null", 3)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurDRStockReserve X", 3)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle And A.IDSenderStore = X.IDDRStore", 4)
        lSQL += ML("AND B.IDDRStockReserve = X.IDDRStockReserve)", 5)

        lSQL += ML("", 2)
        lSQL += ML("-- pre-reserved quantities are never used in receiver stores", 2)
        ' Reversal at the receiver leaves P quantities alone, matching SAF_DCurBalance. Worked
        ' case: removing a link with Quantity 6 on an 'R' row lowers RQuantity by 6 at the
        ' receiver and raises it by 6 at the sender.
        lSQL += ML("UPDATE A", 2)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 3)
        lSQL += ML("RQuantity = A.RQuantity - B.RQuantity,", 4)
        lSQL += ML("AltQuantity = A.AltQuantity - B.AltQuantity,", 4)
        lSQL += ML("RAltQuantity = A.RAltQuantity - B.RAltQuantity", 4)
        lSQL += ML("FROM DCurDRStockReserve A INNER JOIN", 3)
        lSQL += ML("(SELECT B1.IDGRArticle, B1.IDReceiverStore, C1.IDDRStockReserve,", 4)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.Quantity Else 0 End), 0) AS Quantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.Quantity Else 0 End), 0) AS RQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.AltQuantity Else 0 End), 0) AS AltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.AltQuantity Else 0 End), 0) AS RAltQuantity", 5)
        ' This inner join to DDStoreDRow drops links whose store row is already gone. For those
        ' links the reversal is done by SAF_DCurBalance before it deletes them.
        lSQL += ML("FROM DDStoreDRow B1 INNER JOIN deleted C1 ON C1.IDDDStoreDRow = B1.ID", 5)
        lSQL += ML("GROUP BY B1.IDGRArticle, B1.IDReceiverStore, C1.IDDRStockReserve) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDReceiverStore", 4)
        lSQL += ML("AND A.IDDRStockReserve = B.IDDRStockReserve", 5)

        lSQL += ML("", 2)
        lSQL += ML("UPDATE A", 2)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 3)
        lSQL += ML("RQuantity = A.RQuantity + B.RQuantity,", 4)
        lSQL += ML("PQuantity = A.PQuantity + B.PQuantity,", 4)
        lSQL += ML("AltQuantity = A.AltQuantity + B.AltQuantity,", 4)
        lSQL += ML("RAltQuantity = A.RAltQuantity + B.RAltQuantity,", 4)
        lSQL += ML("PAltQuantity = A.PAltQuantity + B.PAltQuantity", 4)
        lSQL += ML("FROM DCurDRStockReserve A INNER JOIN", 3)
        lSQL += ML("(SELECT B1.IDGRArticle, B1.IDSenderStore, C1.IDDRStockReserve,", 4)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.Quantity Else 0 End), 0) AS Quantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.Quantity Else 0 End), 0) AS RQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'P' Then C1.Quantity Else 0 End), 0) AS PQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.AltQuantity Else 0 End), 0) AS AltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.AltQuantity Else 0 End), 0) AS RAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'P' Then C1.AltQuantity Else 0 End), 0) AS PAltQuantity", 5)
        lSQL += ML("FROM DDStoreDRow B1 INNER JOIN deleted C1 ON C1.IDDDStoreDRow = B1.ID", 5)
        lSQL += ML("GROUP BY B1.IDGRArticle, B1.IDSenderStore, C1.IDDRStockReserve) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDSenderStore", 4)
        lSQL += ML("AND A.IDDRStockReserve = B.IDDRStockReserve", 5)
        lSQL += ML("", 2)
        lSQL += ML("END", 2)

        lSQL += ML("IF EXISTS (SELECT 1 FROM inserted) AND @UpdateNeeded = 1", 1)
        lSQL += ML("BEGIN", 2)
        lSQL += ML("INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity)", 2)
        lSQL += ML("SELECT DISTINCT A.IDGRArticle, A.IDReceiverStore, B.IDDRStockReserve, 0, 0, 0, 0, 0, 0", 3)
        lSQL += ML("FROM DDStoreDRow A INNER JOIN inserted B ON A.ID = B.IDDDStoreDRow", 3)
        lSQL += ML("WHERE A.IDReceiverStore Is Not Null", 3)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurDRStockReserve X", 3)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle And A.IDReceiverStore = X.IDDRStore", 4)
        lSQL += ML("AND B.IDDRStockReserve = X.IDDRStockReserve)", 5)
        lSQL += ML("", 2)
        lSQL += ML("INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity, RQuantity, PQuantity, AltQuantity, RAltQuantity, PAltQuantity)", 2)
        lSQL += ML("SELECT DISTINCT A.IDGRArticle, A.IDSenderStore, B.IDDRStockReserve, 0, 0, 0, 0, 0, 0", 3)
        lSQL += ML("FROM DDStoreDRow A INNER JOIN inserted B ON A.ID = B.IDDDStoreDRow", 3)
        lSQL += ML("WHERE A.IDSenderStore Is Not Null", 3)
        lSQL += ML("AND Not Exists (SELECT * FROM DCurDRStockReserve X", 3)
        lSQL += ML("WHERE A.IDGRArticle = X.IDGRArticle And A.IDSenderStore = X.IDDRStore", 4)
        lSQL += ML("AND B.IDDRStockReserve = X.IDDRStockReserve)", 5)

        lSQL += ML("", 2)
        ' Applies inserted links with the same sums. For example, a new link with Quantity 10 on a
        ' '' row adds 10 to the receiver's Quantity and subtracts 10 from the sender's.
        lSQL += ML("UPDATE A", 2)
        lSQL += ML("SET Quantity = A.Quantity + B.Quantity,", 3)
        lSQL += ML("RQuantity = A.RQuantity + B.RQuantity,", 4)
        lSQL += ML("AltQuantity = A.AltQuantity + B.AltQuantity,", 4)
        lSQL += ML("RAltQuantity = A.RAltQuantity + B.RAltQuantity", 4)
        lSQL += ML("FROM DCurDRStockReserve A INNER JOIN", 3)
        lSQL += ML("(SELECT B1.IDGRArticle, B1.IDReceiverStore, C1.IDDRStockReserve,", 4)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.Quantity Else 0 End), 0) AS Quantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.Quantity Else 0 End), 0) AS RQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.AltQuantity Else 0 End), 0) AS AltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.AltQuantity Else 0 End), 0) AS RAltQuantity", 5)
        lSQL += ML("FROM DDStoreDRow B1 INNER JOIN inserted C1 ON C1.IDDDStoreDRow = B1.ID", 5)
        lSQL += ML("GROUP BY B1.IDGRArticle, B1.IDReceiverStore, C1.IDDRStockReserve) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDReceiverStore", 4)
        lSQL += ML("AND A.IDDRStockReserve = B.IDDRStockReserve", 5)

        lSQL += ML("", 2)
        lSQL += ML("UPDATE A", 2)
        lSQL += ML("SET Quantity = A.Quantity - B.Quantity,", 3)
        lSQL += ML("RQuantity = A.RQuantity - B.RQuantity,", 4)
        lSQL += ML("PQuantity = A.PQuantity - B.PQuantity,", 4)
        lSQL += ML("AltQuantity = A.AltQuantity - B.AltQuantity,", 4)
        lSQL += ML("RAltQuantity = A.RAltQuantity - B.RAltQuantity,", 4)
        lSQL += ML("PAltQuantity = A.PAltQuantity - B.PAltQuantity", 4)
        lSQL += ML("FROM DCurDRStockReserve A INNER JOIN", 3)
        lSQL += ML("(SELECT B1.IDGRArticle, B1.IDSenderStore, C1.IDDRStockReserve,", 4)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.Quantity Else 0 End), 0) AS Quantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.Quantity Else 0 End), 0) AS RQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'P' Then C1.Quantity Else 0 End), 0) AS PQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = '' Then C1.AltQuantity Else 0 End), 0) AS AltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'R' Then C1.AltQuantity Else 0 End), 0) AS RAltQuantity,", 5)
        lSQL += ML("IsNull(Sum(Case When B1.DealState = 'P' Then C1.AltQuantity Else 0 End), 0) AS PAltQuantity", 5)
        lSQL += ML("FROM DDStoreDRow B1 INNER JOIN inserted C1 ON C1.IDDDStoreDRow = B1.ID", 5)
        lSQL += ML("GROUP BY B1.IDGRArticle, B1.IDSenderStore, C1.IDDRStockReserve) B", 5)
        lSQL += ML("ON A.IDGRArticle = B.IDGRArticle AND A.IDDRStore = B.IDSenderStore", 4)
        lSQL += ML("AND A.IDDRStockReserve = B.IDDRStockReserve", 5)
        lSQL += ML("", 2)
        lSQL += ML("END", 2)

        lSQL += ML("", 1)
        lSQL += ML("-- delete 0 rows", 1)
        ' Only reservations named in inserted or deleted are checked, so zero rows of other
        ' reservations stay until their own links change.
        lSQL += ML("IF @UpdateNeeded = 1", 1)
        lSQL += ML("DELETE FROM DCurDRStockReserve", 2)
        lSQL += ML("WHERE Quantity = 0 AND RQuantity = 0 AND PQuantity = 0 AND AltQuantity = 0 AND RAltQuantity = 0 AND PAltQuantity = 0", 3)
        lSQL += ML("AND IDDRStockReserve In (SELECT IDDRStockReserve FROM inserted", 4)
        lSQL += ML("UNION SELECT IDDRStockReserve FROM deleted)", 5)

        lSQL += ML("END", 1)
        lSQL += ML("END", 0)

        Return lSQL
    End Function

#End Region

    ''' <summary>
    ''' Returns txt prefixed by tabs tab characters and followed by CRLF. For example, ML("As", 0)
    ''' gives "As" plus CRLF, and ML("x", 2) gives two tabs, "x" and CRLF.
    ''' </summary>
    Public Function ML(ByVal txt As String, Optional ByVal tabs As Integer = 0) As String
        Dim I As Integer
        Dim tab As String

        tab = ""
        ' With tabs at 0 or below, the loop does not run and the line has no indent.
        For I = 1 To tabs
            tab += vbTab
        Next
        ' The CRLF is required, not cosmetic: the scripts contain "--" comments, which run to the
        ' end of the line and would otherwise swallow the statements that follow.
        Return tab + txt + vbCrLf
    End Function

End Module
