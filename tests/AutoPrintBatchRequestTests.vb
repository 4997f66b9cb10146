Imports System.IO
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports Xunit

''' <summary>
''' Requests the page served by start.sh with rows each test writes itself, and reads back the database, the
''' print spool and LogFiles.
''' </summary>
Public Class AutoPrintBatchRequestTests
    ''' <summary>
    ''' The tests need the page already being served at this address, as started by start.sh.
    ''' </summary>
    Private Const PageUrl As String = "http://127.0.0.1:8080/Inventory/Inventory/Report/AutoPrintBatchRequest.aspx"
    ''' <summary>
    ''' FindRoot starts at the test binary folder and walks up until it finds a folder holding
    ''' start.sh.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    ''' <summary>
    ''' Assertions on the spool only see the page's jobs if the page's PRINT_SPOOL names this same
    ''' folder.
    ''' </summary>
    Private Shared ReadOnly Spool As String = If(Environment.GetEnvironmentVariable("PRINT_SPOOL"), Path.Combine(Root, "spool"))
    ''' <summary>
    ''' Takes the connectionString of the first add element in Web.config. The tests share the
    ''' page's database as long as that element is the POSConnection entry.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = XDocument.Load(Path.Combine(Root, "src", "Web.config")).Descendants("add").First().@connectionString

    Private Shared Function FindRoot(dir As String) As String
        ' TrimEnd removes a trailing slash, so GetDirectoryName returns the parent rather than the
        ' same folder. If no folder up to the filesystem root has start.sh, Path.Combine gets
        ' Nothing and throws.
        Return If(File.Exists(Path.Combine(dir, "start.sh")), dir, FindRoot(Path.GetDirectoryName(dir.TrimEnd("/"c))))
    End Function

    Private Shared Function Sql(statement As String, ParamArray values() As Object) As DataTable
        ' Each call opens and closes its own connection. The returned DataTable stays usable after
        ' the connection closes.
        Using cnn As New MySqlConnection(ConnectionString)
            cnn.Open()
            Return New CDBUtil().List(statement, cnn, values)
        End Using
    End Function

    Private Shared Function NewRow(statement As String, ParamArray values() As Object) As Integer
        ' Because every Sql call uses a new connection, LAST_INSERT_ID must run in the same batch
        ' as the INSERT to see the new ID.
        Return CInt(Sql(statement & "; SELECT LAST_INSERT_ID()", values).Rows(0)(0))
    End Function

    ''' <summary>A request of fromShop waiting on toShop, with pairs of material ID and amount.</summary>
    Private Shared Function NewRequest(fromShop As Integer, toShop As Integer, documentTypeID As Integer, ParamArray materialAmounts() As Object) As Integer
        Dim documentID As Integer = NewRow("INSERT INTO Document (ShopID, ToShopID, DocumentTypeID, DueDate) VALUES (@p0, @p1, @p2, CURDATE())", fromShop, toShop, documentTypeID)
        ' Steps through materialAmounts as pairs of material ID and amount. An odd count makes
        ' materialAmounts(i + 1) throw.
        For i As Integer = 0 To materialAmounts.Length - 1 Step 2
            Sql("INSERT INTO DocDetail VALUES (@p0, @p1, @p2)", documentID, materialAmounts(i), materialAmounts(i + 1))
        Next
        Return documentID
    End Function

    Private Shared Sub GetPage(query As String)
        Using client As New Net.WebClient
            ' DownloadString throws on an error status, so a failing page fails the test.
            client.DownloadString(PageUrl & query)
        End Using
    End Sub

    ''' <summary>The one print job in the printer's spool folder.</summary>
    Private Shared Function JobFile(printer As String) As String
        ' Single throws when there are no jobs or more than one, so every caller also asserts that
        ' exactly one job was printed for that printer.
        Return Directory.GetFiles(Path.Combine(Spool, printer)).Single()
    End Function

    Private Shared Function JobRows(printer As String, table As String) As List(Of String())
        Dim lines() As String = File.ReadAllLines(JobFile(printer))
        ' Skips down to the "[table]" line. Skip(2) drops that marker and the column-name line
        ' written by PrintToPrinter, and TakeWhile stops at the next section. A table that isn't
        ' in the job gives an empty list.
        Return lines.SkipWhile(Function(l) l <> "[" & table & "]").Skip(2).TakeWhile(Function(l) Not l.StartsWith("[")) _
                    .Select(Function(l) l.Split(ControlChars.Tab)).ToList()
    End Function

    Private Shared Function Cells(row() As String) As String
        ' In a matrix row, fields 0 to 4 are the block, the row number, the code, the name and the
        ' unit. Fields 5 to 9 are the five inventory columns, so a repeated header row gives "Shop
        ' 1|Shop 2|Shop 3|Shop 4|Shop 5".
        Return String.Join("|", row.Skip(5).Take(5))
    End Function

    ''' <summary>
    ''' An inventory whose transfer group holds types 501 (matrix, printer Matrix-ID) and 502 (short list, printer
    ''' Small-ID), three requesting inventories, five materials and these waiting requests:
    ''' 501: R0 M0 2, M1 3.5; R1 M0 1, M2 4; R2 M3 12, M4 1. 502: R0 M0 5, M1 1; R1 M1 2.
    ''' </summary>
    Private Class Scenario
        Public Inventory As Integer
        Public Requesters(2) As Integer
        ''' <summary>
        ''' VB arrays are declared by upper bound, so Requesters has 3 slots and Materials has 5.
        ''' </summary>
        Public Materials(4) As Integer
        Public Requests As New List(Of Integer)

        Public Sub New()
            ' Every Scenario inserts new shops and materials. Because each test works on its own
            ' IDs and its own printer folders, tests don't read each other's rows.
            Inventory = NewRow("INSERT INTO ShopData (ShopName) VALUES ('Central')")
            For i As Integer = 0 To 2
                Requesters(i) = NewRow("INSERT INTO ShopData (ShopName) VALUES (@p0)", "Branch " & i)
            Next
            For i As Integer = 0 To 4
                Materials(i) = NewRow("INSERT INTO Materials (MaterialCode, MaterialName, UnitLargeName) VALUES (@p0, @p1, 'Box')", "M" & i, "Material " & i)
            Next
            ' Only M0 has stock, 10. The page reads stock 0 for every other material.
            Sql("INSERT INTO MaterialStock VALUES (@p0, @p1, 10)", Inventory, Materials(0))
            ' Both types are in transfer group 1. Putting the inventory ID in the printer name
            ' gives each test its own spool subfolder.
            Sql("INSERT INTO DocumentType VALUES (501, @p0, 1, @p1), (502, @p0, 1, @p2)", Inventory, "Matrix-" & Inventory, "Small-" & Inventory)
            Requests.Add(NewRequest(Requesters(0), Inventory, 501, Materials(0), 2, Materials(1), 3.5))
            Requests.Add(NewRequest(Requesters(1), Inventory, 501, Materials(0), 1, Materials(2), 4))
            Requests.Add(NewRequest(Requesters(2), Inventory, 501, Materials(3), 12, Materials(4), 1))
            Requests.Add(NewRequest(Requesters(0), Inventory, 502, Materials(0), 5, Materials(1), 1))
            Requests.Add(NewRequest(Requesters(1), Inventory, 502, Materials(1), 2))
            ' INSERT IGNORE lets every Scenario run, even after staff 1 has already been inserted.
            Sql("INSERT IGNORE INTO StaffData VALUES (1, 'Somchai', 'Jaidee')")
        End Sub
    End Class

    <Fact>
    Public Sub AutoCreate_OneRequestAndOnePrepareBatchPerType_Once()
        Dim s As New Scenario
        ' This request waits on a different inventory, so it must stay unbatched.
        Dim otherInventory As Integer = NewRequest(s.Requesters(0), s.Requesters(1), 501, s.Materials(0), 1)
        Sql("INSERT INTO DocumentType VALUES (601, @p0, 2, 'Borrow')", s.Inventory)
        ' Type 601 belongs to group 2. Its request is asserted below to keep RequestBatchID 0.
        Dim otherType As Integer = NewRequest(s.Requesters(0), s.Inventory, 601, s.Materials(0), 1)
        Dim batched As Integer = NewRequest(s.Requesters(0), s.Inventory, 501, s.Materials(0), 1)
        ' A request already in batch 999999 must not be moved into a new batch.
        Sql("UPDATE Document SET RequestBatchID = 999999 WHERE DocumentID = @p0", batched)

        GetPage("?InvenID=" & s.Inventory)

        Dim batches As DataTable = Sql("SELECT DocumentBatchID, BatchType, DocumentTypeID, RequestBatchID FROM DocumentBatch WHERE DocumentShopID = @p0 ORDER BY DocumentBatchID", s.Inventory)
        ' Expects a request batch and then a prepare batch for 501, followed by the same pair for
        ' 502.
        Assert.Equal({"1 501", "2 501", "1 502", "2 502"}, batches.Rows.Cast(Of DataRow).Select(Function(r) r("BatchType") & " " & r("DocumentTypeID")))
        Assert.Equal(batches.Rows(0)("DocumentBatchID"), batches.Rows(1)("RequestBatchID"))
        Assert.Equal(batches.Rows(2)("DocumentBatchID"), batches.Rows(3)("RequestBatchID"))
        Dim batchOf = Function(documentID As Integer) Sql("SELECT RequestBatchID FROM Document WHERE DocumentID = @p0", documentID).Rows(0)(0)
        Assert.Equal({0, 0, 999999}, {batchOf(otherInventory), batchOf(otherType), batchOf(batched)})
        Assert.All(s.Requests.Take(3), Sub(id) Assert.Equal(batches.Rows(0)("DocumentBatchID"), batchOf(id)))
        Assert.All(s.Requests.Skip(3), Sub(id) Assert.Equal(batches.Rows(2)("DocumentBatchID"), batchOf(id)))

        ' A second call with the same inventory finds nothing waiting, and a call without InvenID
        ' does nothing. So the batch count stays 4 and no new print job appears.
        Dim jobs As Integer = Directory.GetFiles(Spool, "*", SearchOption.AllDirectories).Length
        GetPage("?InvenID=" & s.Inventory)
        GetPage("")
        Assert.Equal(4, Sql("SELECT * FROM DocumentBatch WHERE DocumentShopID = @p0", s.Inventory).Rows.Count)
        Assert.Equal(jobs, Directory.GetFiles(Spool, "*", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub MatrixPrint_OtherTypeGoesToItsPrinterWithHeaderAndAmounts()
        Dim s As New Scenario
        GetPage("?InvenID=" & s.Inventory)

        Dim printer As String = "Matrix-" & s.Inventory
        ' CR characters are removed so the check holds whether the job file uses CRLF or LF.
        Assert.StartsWith("Report: CRBatchTransfer-TH.rpt" & vbLf & "Printer: " & printer, File.ReadAllText(JobFile(printer)).Replace(vbCr, ""))
        Dim header() As String = JobRows(printer, "dtDocHeader").Single()
        Dim batch As DataRow = Sql("SELECT BatchNumber, BatchRefNumber FROM DocumentBatch WHERE DocumentShopID = @p0 AND DocumentTypeID = 501 AND BatchType = 1", s.Inventory).Rows(0)
        Dim staff As String = Sql("SELECT CONCAT(StaffFirstName, '  ', StaffLastName) FROM StaffData WHERE StaffID = 1").Rows(0)(0)
        ' Only the inserting staff is set; the unset update staff 0 is not there and prints blank.
        Assert.Equal({"เอกสารเตรียมสินค้า", batch("BatchNumber"), batch("BatchRefNumber"), staff, ""}, {header(0), header(1), header(2), header(21), header(22)})

        Dim rows As List(Of String()) = JobRows(printer, "dtBatchDataTransfer")
        ' Each row holds the block, the row number, the code, the name, the unit, five inventory
        ' columns (here three used and two blank), the total, the stock and the stock left. Stock
        ' left is stock minus total: M0 gives 10 - 3 = 7.00 and M1 gives 0 - 3.5 = -3.50. A zero
        ' cell prints blank.
        Assert.Equal({"1|#|รหัสสินค้า|ชื่อสินค้า|หน่วย|Branch 0|Branch 1|Branch 2|||รวม|สต็อกปัจจุบัน|สต็อกคงเหลือ",
                      "1|1|M0|Material 0|Box|2.00|1.00||||3.00|10.00|7.00",
                      "1|2|M1|Material 1|Box|3.50|||||3.50|0.00|-3.50",
                      "1|3|M2|Material 2|Box||4.00||||4.00|0.00|-4.00",
                      "1|4|M3|Material 3|Box|||12.00|||12.00|0.00|-12.00",
                      "1|5|M4|Material 4|Box|||1.00|||1.00|0.00|-1.00"}, rows.Select(Function(r) String.Join("|", r)))
    End Sub

    <Fact>
    Public Sub ShortList_Type502GoesToItsPrinterWithTotals()
        Dim s As New Scenario
        GetPage("?InvenID=" & s.Inventory)

        Dim printer As String = "Small-" & s.Inventory
        Assert.StartsWith("Report: CRPrepareBatchSmall.rpt", File.ReadAllText(JobFile(printer)))
        ' The short list sums each material over all requesters: M0 is 5, and M1 is 1 + 2 = 3.
        Assert.Equal({"1|M0|Material 0|5.00||Box|||", "2|M1|Material 1|3.00||Box|||"},
                     JobRows(printer, "dtDocDetail").Select(Function(r) String.Join("|", r)))
    End Sub

    <Fact>
    Public Sub FailedBatchCall_IsAppendedToTheDailyLog()
        Dim s As New Scenario
        ' Only the text added to today's log after this snapshot is checked, so earlier runs don't
        ' affect the result.
        Dim logFile As String = Path.Combine(Root, "src", "LogFiles", "AutoPrintBatch_" & Now.ToString("yyyyMMdd") & ".txt")
        Dim before As String = If(File.Exists(logFile), File.ReadAllText(logFile), "")
        ' With the table renamed, every DocumentBatch query fails. Finally puts the table back
        ' even when the request throws.
        Sql("RENAME TABLE DocumentBatch TO DocumentBatch_Locked")
        Try
            GetPage("?InvenID=" & s.Inventory)
        Finally
            Sql("RENAME TABLE DocumentBatch_Locked TO DocumentBatch")
        End Try

        Dim added As String = File.ReadAllText(logFile).Substring(before.Length)
        ' Expects exactly two new "PrintAuto: " entries, matching the scenario's two document
        ' types.
        Assert.Equal(2, added.Split({"PrintAuto: "}, StringSplitOptions.None).Length - 1)
        Assert.Contains("DocumentBatch' doesn't exist", added)
        Assert.False(Directory.Exists(Path.Combine(Spool, "Matrix-" & s.Inventory)))
    End Sub

    <Fact>
    Public Sub FailedPrintOfOneType_IsLoggedAndTheNextTypeStillPrints()
        Dim s As New Scenario
        ' Type 503 sorts after 502, so it is processed after the type whose report is missing. It
        ' should still print on its own printer.
        Sql("INSERT INTO DocumentType VALUES (503, @p0, 1, @p1)", s.Inventory, "After-" & s.Inventory)
        NewRequest(s.Requesters(2), s.Inventory, 503, s.Materials(0), 1)
        Dim report As String = Path.Combine(Root, "src", "Inventory", "Inventory", "Report", "CRPrepareBatchSmall.rpt")
        Dim logFile As String = Path.Combine(Root, "src", "LogFiles", "AutoPrintBatch_" & Now.ToString("yyyyMMdd") & ".txt")
        Dim before As String = If(File.Exists(logFile), File.ReadAllText(logFile), "")
        ' Without the short-list report file, ReportDocument.Load throws with "Load report
        ' failed.", which must reach the log.
        File.Move(report, report & ".away")
        Try
            GetPage("?InvenID=" & s.Inventory)
        Finally
            File.Move(report & ".away", report)
        End Try

        Assert.Contains("Load report failed.", File.ReadAllText(logFile).Substring(before.Length))
        Assert.False(Directory.Exists(Path.Combine(Spool, "Small-" & s.Inventory)))
        Assert.StartsWith("Report: CRBatchTransfer-TH.rpt", File.ReadAllText(JobFile("After-" & s.Inventory)))
    End Sub

    <Fact>
    Public Sub Matrix_BlocksOfFiveInventoriesWithTheHeaderRepeatedBeforeThe20thMaterial()
        Dim inventory As Integer = NewRow("INSERT INTO ShopData (ShopName) VALUES ('Central')")
        Sql("INSERT INTO DocumentType VALUES (501, @p0, 1, @p1)", inventory, "Big-" & inventory)
        Dim materials As New List(Of Object)
        For m As Integer = 1 To 21
            materials.Add(NewRow("INSERT INTO Materials (MaterialCode, MaterialName, UnitLargeName) VALUES (@p0, 'Material', 'Box')", "X" & m.ToString("00")))
        Next
        ' Shop k asks for k of the first material; Shop 1 also asks for 1 of each other material.
        For k As Integer = 1 To 112
            Dim shop As Integer = NewRow("INSERT INTO ShopData (ShopName) VALUES (@p0)", "Shop " & k)
            ' Shop 1's request lists materials 2 to 21 with 1 each, then material 1 with 1.
            NewRequest(shop, inventory, 501, If(k = 1, materials.Skip(1).SelectMany(Function(m) {m, 1}).Concat({materials(0), 1}).ToArray(), {materials(0), k}))
        Next

        GetPage("?InvenID=" & inventory)

        Dim rows As List(Of String()) = JobRows("Big-" & inventory, "dtBatchDataTransfer")
        ' 23 blocks of five inventories, each a header, materials 1 to 19, the header again, materials 20 and 21.
        Assert.Equal(23 * 23, rows.Count)
        Dim block1 As List(Of String()) = rows.Take(23).ToList()
        ' Field 1 is the row number, and the repeated header shows "#" there.
        Assert.Equal({"1", "2", "19", "#", "20"}, {block1(1)(1), block1(2)(1), block1(19)(1), block1(20)(1), block1(21)(1)})
        Assert.Equal("Shop 1|Shop 2|Shop 3|Shop 4|Shop 5", Cells(block1(20)))
        ' On the first material, shops 1 to 5 asked for 1 to 5.
        Assert.Equal("1.00|2.00|3.00|4.00|5.00", Cells(block1(1)))
        ' The second material is asked for only by Shop 1.
        Assert.Equal("1.00||||", Cells(block1(2)))
        Dim block23 As List(Of String()) = rows.Skip(22 * 23).ToList()
        Assert.True(block23.All(Function(r) r(0) = "23"))
        ' 22 full blocks cover 110 shops, so the last block holds Shops 111 and 112 and three
        ' blank columns.
        Assert.Equal("Shop 111|Shop 112|||", Cells(block23(0)))
        Assert.Equal("111.00|112.00|||", Cells(block23(1)))
        Assert.Equal("Shop 111|Shop 112|||", Cells(block23(20)))
    End Sub

    <Fact>
    Public Sub SetColIndex_GivesEachCycleItsFiveInventories()
        Dim page As New Inventory_Report_AutoPrintBatchRequest
        For cycle As Integer = 1 To 40
            ' Cycle n gives the zero-based inventory range (n - 1) * 5 to n * 5 - 1; cycle 3 gives
            ' 10-14. Cycle 41 is asserted to give 0-0.
            Assert.Equal((cycle - 1) * 5 & "-" & (cycle * 5 - 1), page.SetColIndexStart(cycle) & "-" & page.SetColIndexEnd(cycle))
        Next
        Assert.Equal("0-0", page.SetColIndexStart(41) & "-" & page.SetColIndexEnd(41))
    End Sub
End Class
