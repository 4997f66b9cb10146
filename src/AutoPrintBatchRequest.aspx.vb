' Creates and prints batch documents automatically while the page loads. Page_Load opens a MySQL
' connection, reads the inventory id from the query string and loads column captions. It then asks
' the inventory module for the transfer-group document types. For each type it has the module
' create a request batch and a prepare batch, loads the batch detail into the shared docData
' field, builds a DataSet from it and sends that to the type's printer through a Crystal Reports
' document. Type 502 gets a flat material list; every other type gets a matrix with five inventory
' columns per block. Failures go to a daily text log, and the connection is closed on unload.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports ClsWebInventory
Imports ClsWebInventory.Shops
Imports ClsWebInventory.Staffs
Imports pRoMiSeLanguage
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports POSInventoryPOROModule
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Globalization

Public Class Inventory_Report_AutoPrintBatchRequest
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents CrReport As Global.CrystalDecisions.Web.CrystalReportViewer

    ''' <summary>
    ''' Page_Load replaces this with a fresh object for each document type, and the inventory module
    ''' fills it. Both dataset builders read only this field, so they give meaningful output only
    ''' after LoadDocumentBatchDetail has loaded it.
    ''' </summary>
    Private docData As RequestAndPrepareBatch_Data
    Private objInv As POSInventoryPOROModule.POSInventoryPOROModule
    Private materialLists As New List(Of ListMaterialDetail_Data)
    ''' <summary>
    ''' langID stays 2 throughout. It is passed to the inventory module and to the caption lookup,
    ''' and GenarateDataset tests it to choose the document title.
    ''' </summary>
    Private InvId As Integer, langID As Integer = 2
    Private objDB As New POSMySQL.POSControl.CDBUtil
    Private objCnn As New MySqlConnection
    Private staffData As Staff_Data
    Private shopData As Shop_Data
    Dim strResultText As String = ""
    ''' <summary>
    ''' Page_Load sets this just before each AutoCreateRequestBatchAndPrepareBatch call, and
    ''' LoadDocumentBatchDetail reads it when it loads the report. The report chosen here must match
    ''' the dataset chosen there, because both decisions test for type 502.
    ''' </summary>
    Private crPath As String
    Dim docHeader As String
    Private ListLangData As New List(Of Language_Data)
    ''' <summary>
    ''' SetLanguage fills these six captions from caption entries 5 to 10. GenarateDataset writes
    ''' them into every header row of the matrix.
    ''' </summary>
    Private headerMaterialCode As String
    Private headerMaterialName As String
    Private headerUnitName As String
    Private headerSumAmount As String
    Private headerCurrentStock As String
    Private headerRemainStock As String

    Private InvC As CultureInfo = CultureInfo.InvariantCulture

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Every module call and staff lookup below shares this connection, and Page_Unload
            ' closes it.
            objCnn = objDB.EstablishConnection
            Dim lsiShop As New List(Of Shop_Data)
            Dim errMsg As String = ""
            Dim shopIdOfBatch = ""
            Call InventoryDefault(objDB, objCnn, lsiShop, errMsg)

            ' A non-numeric InvenID makes CInt throw. The outer Catch logs that exception, and
            ' nothing is created or printed.
            InvId = CInt(Request.QueryString("InvenID"))


            ' This must run before any dataset is built, because GenarateDataset calls ToString on
            ' the header captions set here.
            SetLanguage()

            Dim dataTransferGroup As New List(Of DocumentTypeFromTransferGroup_Data)
            Dim dataPrepareGroup As New List(Of DocumentTypeFromTransferGroup_Data)
            Dim dataBorrowGroup As New List(Of DocumentTypeFromTransferGroup_Data)
            Dim dataReturnGroup As New List(Of DocumentTypeFromTransferGroup_Data)

            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, 1, InvId, langID)
            ' The call fills the four lists. Only dataTransferGroup decides what this page creates
            ' and prints.
            objInv.TransferGroup_ListAllTransferGroupDocument(dataTransferGroup, dataBorrowGroup, dataPrepareGroup, dataReturnGroup, shopIdOfBatch)

            If dataTransferGroup.Count > 0 Then

                ' Each entry supplies a document type id and a printer name, and each gets one
                ' create-and-print pass. AutoCreateRequestBatchAndPrepareBatch catches and logs
                ' its own failures, so one failed type does not stop the loop.
                For i As Integer = 0 To dataTransferGroup.Count - 1

                    ' A new object per type keeps batch data from the previous iteration out of
                    ' this iteration's printout.
                    docData = New RequestAndPrepareBatch_Data

                    'ระบบขอจะจองตาม invoicence ของจองต่อจองถึงจะออก batch ถ้าให้เป็นยอดรวมต้องแยก method adjust ออกมา
                    If dataTransferGroup(i).DocumentTypeID = 502 Then
                        ' For type 502 the small report is paired with
                        ' GenarateDatasetForPrintSmall, whose single table is dtDocDetail.
                        crPath = Server.MapPath("..\Inventory\Report\CRPrepareBatchSmall.rpt")
                        'รอบเดียว และ หลาย ใบงเอกสาร ต้องไม่เหมือนกัน
                        AutoCreateRequestBatchAndPrepareBatch(dataTransferGroup(i).DocumentTypeID, dataTransferGroup(i).PrinterNameForAutoCreateRequestBatch)
                    Else
                        ' Every other type uses the transfer report fed by GenarateDataset's three
                        ' tables.
                        crPath = Server.MapPath("..\Inventory\Report\CRBatchTransfer-TH.rpt")
                        AutoCreateRequestBatchAndPrepareBatch(dataTransferGroup(i).DocumentTypeID, dataTransferGroup(i).PrinterNameForAutoCreateRequestBatch)
                    End If

                Next
            End If

        Catch ex As Exception
            ' An exception here comes from setup, for example the connection, the query string or
            ' the module call. It ends the whole run, and later document types are skipped.
            WriteErrorLogFile("PrintAuto", ex.Message, "AutoPrintBatch")
        End Try
    End Sub
    ''' <summary>
    ''' The module creates the batches for this type, dated Now, for InvId. On success the results
    ''' are read from docData.RequestBatchData and docData.PrepareMatrixBatchData.
    ''' </summary>
    Public Sub AutoCreateRequestBatchAndPrepareBatch(requestBatchTypeId As Integer, printerName As String)
        ' On failure, strResultText holds the message written to the daily log. The same field is
        ' reused by every call, including StaffInfo, so it only holds the latest message. An
        ' exception is logged too, and Page_Load goes on with the next document type.
        Try
            If objInv.Batch_AutoCreateRequestBatchAndPrepareBatch(requestBatchTypeId, InvId, Now, langID, docData.RequestBatchData, docData.PrepareMatrixBatchData.BatchData, strResultText) Then

                ' A success that returns a zero shop id or a zero batch id prints nothing and
                ' writes nothing to the log.
                If docData.RequestBatchData.DocumentShopID <> 0 And docData.RequestBatchData.DocumentBatchID <> 0 Then
                    LoadDocumentBatchDetail(docData.RequestBatchData.DocumentShopID, docData.RequestBatchData.DocumentBatchID, printerName, requestBatchTypeId)
                End If

            Else
                WriteErrorLogFile("PrintAuto", strResultText, "AutoPrintBatch")
            End If
        Catch ex As Exception
            WriteErrorLogFile("PrintAuto", ex.Message, "AutoPrintBatch")
        End Try

    End Sub
    ''' <summary>
    ''' The ids passed in are the ones AutoCreateRequestBatchAndPrepareBatch read from docData, so
    ''' both id pairs given to the module are the same. A successful load refills docData, and the
    ''' report is then printed from it.
    ''' </summary>
    Public Sub LoadDocumentBatchDetail(ShopID As Integer, DocID As Integer, printerName As String, requestBatchTypeID As Integer)

        If objInv.RequestPrepareBatch_LoadDocumentBatchDetail(DocID, ShopID, docData.RequestBatchData.DocumentBatchID, docData.RequestBatchData.DocumentShopID, docData, strResultText) Then
            Dim myDs As DataSet
            If requestBatchTypeID = 502 Then
                myDs = GenarateDatasetForPrintSmall()
            Else
                myDs = GenarateDataset()
            End If
            ' The Using block disposes the report document after printing, even if Load,
            ' SetDataSource or PrintToPrinter throws. Such an exception reaches the caller's
            ' Catch.
            Using rpx = New ReportDocument()
                rpx.Load(crPath)
                rpx.SetDataSource(myDs)
                rpx.PrintOptions.PrinterName = printerName 'เอาชื่อเครื่องปริ้น ในตาราง printername 
                ' The arguments request one collated copy. Start and end page 0 mean the whole
                ' report.
                rpx.PrintToPrinter(1, True, 0, 0) 'คำสั่งปริ้น เลขที่ สำเนา
            End Using
        Else
            WriteErrorLogFile("PrintAuto", strResultText, "AutoPrintBatch")
        End If
    End Sub
    ''' <summary>
    ''' Builds three tables. dtDocHeader holds one row of document fields. dtBatchDataTransfer holds
    ''' the inventory matrix. dtBatchTrnasferCol is added with columns but no rows. The batch's
    ''' inventories are split into blocks of five, and BatchGroup numbers each block. A block starts
    ''' with a header row naming its five inventories, followed by one row per material with that
    ''' material's amounts in those inventories. The header row is repeated inside a block every 19
    ''' materials.
    ''' </summary>
    Function GenarateDataset() As DataSet

        Dim myDs As New DataSet
        Dim dtDocHeader As DataTable = New DataTable
        Dim dtBatchDataTransfer As DataTable = New DataTable
        Dim drDocHead As DataRow
        Dim drCell As DataRow
        Dim dtBatchTrnasferCol As DataTable = New DataTable
        Dim sColIndexStartInCycle, sColIndexEndInCycle As Integer

        ' This holds the first inventory index of the current block. The amount loop starts there,
        ' and each material row restarts from it.
        Dim lPriceAndAmountCycle As Integer = 0

        Dim cycleRound As Integer


        'Creating DataTable Batch Transfer
        Dim sColData As Integer

        'dtDocHeader
        dtDocHeader.Clear()
        dtDocHeader.TableName = "dtDocHeader"
        dtDocHeader.Columns.Add("DocumentTypeName", GetType(String))
        dtDocHeader.Columns.Add("DocumentNumber", GetType(String))
        dtDocHeader.Columns.Add("DocumentRefNumber", GetType(String))
        dtDocHeader.Columns.Add("InvoiceRef", GetType(String))
        dtDocHeader.Columns.Add("DocumentDate", GetType(DateTime))
        dtDocHeader.Columns.Add("DocumentNote", GetType(String))
        dtDocHeader.Columns.Add("VendorCode", GetType(String))
        dtDocHeader.Columns.Add("VendorName", GetType(String))
        dtDocHeader.Columns.Add("VendorAddress1", GetType(String))
        dtDocHeader.Columns.Add("VendorAddress2", GetType(String))
        dtDocHeader.Columns.Add("VendorCity", GetType(String))
        dtDocHeader.Columns.Add("ProvinceName", GetType(String))
        dtDocHeader.Columns.Add("VendorZipCode", GetType(String))
        dtDocHeader.Columns.Add("VendorTelephone", GetType(String))
        dtDocHeader.Columns.Add("VendorTermOfPayment", GetType(String))
        dtDocHeader.Columns.Add("VendorCreditDay", GetType(String))
        dtDocHeader.Columns.Add("InventoryName", GetType(String))
        dtDocHeader.Columns.Add("ToInventoryName", GetType(String))
        dtDocHeader.Columns.Add("FromInventoryName", GetType(String))
        dtDocHeader.Columns.Add("VendorFax", GetType(String))
        dtDocHeader.Columns.Add("DueDate", GetType(String))
        dtDocHeader.Columns.Add("InsertBy", GetType(String))
        dtDocHeader.Columns.Add("UpdateBy", GetType(String))
        dtDocHeader.Columns.Add("ApproveBy", GetType(String))
        dtDocHeader.Columns.Add("CancelBy", GetType(String))

        dtBatchDataTransfer.Clear()
        dtBatchDataTransfer.TableName = "dtBatchDataTransfer"
        dtBatchDataTransfer.Columns.Add("BatchGroup", GetType(String))
        dtBatchDataTransfer.Columns.Add("No", GetType(String))
        dtBatchDataTransfer.Columns.Add("MaterialCode", GetType(String))
        dtBatchDataTransfer.Columns.Add("MaterialName", GetType(String))
        dtBatchDataTransfer.Columns.Add("UnitName", GetType(String))
        dtBatchDataTransfer.Columns.Add("ColData1", GetType(String))
        dtBatchDataTransfer.Columns.Add("ColData2", GetType(String))
        dtBatchDataTransfer.Columns.Add("ColData3", GetType(String))
        dtBatchDataTransfer.Columns.Add("ColData4", GetType(String))
        dtBatchDataTransfer.Columns.Add("ColData5", GetType(String))
        dtBatchDataTransfer.Columns.Add("SumAmount", GetType(String))
        dtBatchDataTransfer.Columns.Add("CurrentStock", GetType(String))
        dtBatchDataTransfer.Columns.Add("RemainStock", GetType(String))


        dtBatchTrnasferCol.Clear()
        dtBatchTrnasferCol.TableName = "dtBatchTrnasferCol"
        dtBatchTrnasferCol.Columns.Add("BatchGroup", GetType(String))
        dtBatchTrnasferCol.Columns.Add("Col1", GetType(String))
        dtBatchTrnasferCol.Columns.Add("Col2", GetType(String))
        dtBatchTrnasferCol.Columns.Add("Col3", GetType(String))
        dtBatchTrnasferCol.Columns.Add("Col4", GetType(String))
        dtBatchTrnasferCol.Columns.Add("Col5", GetType(String))

        'Loading D2 Row
        drDocHead = dtDocHeader.NewRow()

        ' Any langID other than 2 gets the English title.
        If langID = 2 Then
            drDocHead("DocumentTypeName") = "เอกสารเตรียมสินค้า"
        Else
            drDocHead("DocumentTypeName") = "Prepare Order"
        End If

        drDocHead("DocumentNumber") = docData.RequestBatchData.BatchNumber
        drDocHead("DocumentRefNumber") = docData.RequestBatchData.BatchRefNumber
        drDocHead("InvoiceRef") = ""

        ' A Date compared with Nothing is tested against its default value, so an unset batch date
        ' takes this branch and is left empty.
        If docData.RequestBatchData.BatchDate = Nothing Then
            drDocHead("DocumentDate") = DBNull.Value
        Else
            drDocHead("DocumentDate") = docData.RequestBatchData.BatchDate.ToString("dd MMMM yyyy")
        End If

        drDocHead("DocumentNote") = docData.RequestBatchData.BatchNote
        drDocHead("VendorCode") = ""
        drDocHead("VendorName") = ""
        drDocHead("VendorAddress1") = ""
        drDocHead("VendorAddress2") = ""
        drDocHead("VendorCity") = ""
        drDocHead("ProvinceName") = ""
        drDocHead("VendorZipCode") = ""
        drDocHead("VendorTelephone") = ""
        drDocHead("VendorFax") = ""
        drDocHead("VendorTermOfPayment") = ""
        drDocHead("VendorCreditDay") = ""


        drDocHead("InventoryName") = ""
        drDocHead("ToInventoryName") = ""
        drDocHead("FromInventoryName") = ""

        ' DueDate is a string column, so an unset delivery date is written as an empty string, not
        ' as DBNull.
        If docData.RequestBatchData.BatchDeliveryDate = Nothing Then
            drDocHead("DueDate") = ""
        Else
            drDocHead("DueDate") = docData.RequestBatchData.BatchDeliveryDate.ToString("dd MMMM yyyy")
        End If


        ' Each staff lookup reuses staffData and strResultText. A failed lookup leaves that cell
        ' empty instead of reusing the previous name. Names are joined with two spaces.
        If StaffInfo(objDB, objCnn, docData.RequestBatchData.InsertBatchStaffID, staffData, strResultText) Then
            drDocHead("InsertBy") = staffData.StaffFirstName + "  " + staffData.StaffLastName
        Else
            drDocHead("InsertBy") = ""
        End If

        If StaffInfo(objDB, objCnn, docData.RequestBatchData.UpdateBatchStaffID, staffData, strResultText) Then
            drDocHead("UpdateBy") = staffData.StaffFirstName + "  " + staffData.StaffLastName
        Else
            drDocHead("UpdateBy") = ""
        End If

        If StaffInfo(objDB, objCnn, docData.RequestBatchData.ApproveBatchStaffID, staffData, strResultText) Then
            drDocHead("ApproveBy") = staffData.StaffFirstName + "  " + staffData.StaffLastName
        Else
            drDocHead("ApproveBy") = ""
        End If

        If StaffInfo(objDB, objCnn, docData.RequestBatchData.CancelBatchStaffID, staffData, strResultText) Then
            drDocHead("CancelBy") = staffData.StaffFirstName + "  " + staffData.StaffLastName
        Else
            drDocHead("CancelBy") = ""
        End If

        dtDocHeader.Rows.Add(drDocHead)
        myDs.Tables.Add(dtDocHeader)


        Dim items As Integer = 0
        Dim colAddDataCount As Integer = 0
        Dim countColInRowSubMaterial As Integer = 1
        Dim indexColInSubMaterial As Integer = 0

        ' With no materials, dtBatchDataTransfer stays empty, but all three tables are still added
        ' to the DataSet.
        If docData.PrepareMatrixBatchData.MaterialInMatrixList.Count > 0 Then

            'Calculate Cycle
            cycleRound = Math.Ceiling(docData.PrepareMatrixBatchData.InventoryListInBatch.Count / 5)

            For j As Integer = 1 To cycleRound

                countColInRowSubMaterial = 1
                colAddDataCount = 0

                ' These give the inclusive, 0-based range of five inventory indexes for block j.
                ' For j = 2 the range is 5 to 9.
                sColIndexStartInCycle = SetColIndexStart(j)
                sColIndexEndInCycle = SetColIndexEnd(j)

                If j = cycleRound Then
                    If sColIndexStartInCycle > docData.PrepareMatrixBatchData.InventoryListInBatch.Count Then
                        Exit For
                    End If

                End If

                'Loading Header DataTable
                drCell = dtBatchDataTransfer.NewRow()

                ' Every row in the block carries the block number j, so the header row and its
                ' material rows share the same group value.
                drCell("BatchGroup") = j
                drCell("No") = "#"
                drCell("MaterialCode") = headerMaterialCode.ToString()
                drCell("MaterialName") = headerMaterialName.ToString()
                drCell("UnitName") = headerUnitName.ToString()

                'set column data index to 5 column and change column back to continue

                For sColData = sColIndexStartInCycle To sColIndexEndInCycle

                    ' Indexes past the last inventory get blank captions, so the last block still
                    ' fills ColData1 to ColData5. With 12 inventories, block 3 leaves ColData3 to
                    ' ColData5 blank.
                    If sColData > docData.PrepareMatrixBatchData.InventoryListInBatch.Count - 1 Then
                        drCell("ColData" & (colAddDataCount + 1)) = ""
                        colAddDataCount += 1
                    Else
                        drCell("ColData" & (colAddDataCount + 1)) = docData.PrepareMatrixBatchData.InventoryListInBatch(sColData).InventoryName.ToString()
                        colAddDataCount += 1
                    End If
                Next

                drCell("SumAmount") = headerSumAmount.ToString() 'Sum Amount and Total Price
                drCell("CurrentStock") = headerCurrentStock.ToString()
                drCell("RemainStock") = headerRemainStock.ToString()
                dtBatchDataTransfer.Rows.Add(drCell)

                ' The range is read again because the repeated-header branch below also resets
                ' these variables to the same block bounds.
                lPriceAndAmountCycle = SetColIndexStart(j)
                sColIndexEndInCycle = SetColIndexEnd(j)

                'Loading Row Detail
                For md As Integer = 0 To docData.PrepareMatrixBatchData.MaterialInMatrixList.Count - 1


                    ' The counter starts at 1 and goes up once per material row. It reaches 20
                    ' after 19 materials, so a header row is inserted before md = 19, md = 38 and
                    ' so on, and the counter goes back to 1.
                    If countColInRowSubMaterial = 20 Then
                        indexColInSubMaterial = 0
                        drCell = dtBatchDataTransfer.NewRow()
                        drCell("BatchGroup") = j
                        drCell("No") = "#"
                        drCell("MaterialCode") = headerMaterialCode.ToString()
                        drCell("MaterialName") = headerMaterialName.ToString()
                        drCell("UnitName") = headerUnitName.ToString()
                        sColIndexStartInCycle = SetColIndexStart(j)
                        sColIndexEndInCycle = SetColIndexEnd(j)

                        For sColData = sColIndexStartInCycle To sColIndexEndInCycle

                            If sColData > docData.PrepareMatrixBatchData.InventoryListInBatch.Count - 1 Then
                                drCell("ColData" & (indexColInSubMaterial + 1)) = ""
                                indexColInSubMaterial += 1
                            Else
                                drCell("ColData" & (indexColInSubMaterial + 1)) = docData.PrepareMatrixBatchData.InventoryListInBatch(sColData).InventoryName.ToString()
                                indexColInSubMaterial += 1
                            End If
                        Next

                        drCell("SumAmount") = headerSumAmount.ToString()
                        drCell("CurrentStock") = headerCurrentStock.ToString()
                        drCell("RemainStock") = headerRemainStock.ToString()

                        dtBatchDataTransfer.Rows.Add(drCell)

                        lPriceAndAmountCycle = SetColIndexStart(j)
                        sColIndexEndInCycle = SetColIndexEnd(j)

                        countColInRowSubMaterial = 1
                    End If

                    ' items counts the ColData position from 0 for each material row. It increases
                    ' even for blank cells, so each row uses ColData1 to ColData5.
                    items = 0

                    drCell = dtBatchDataTransfer.NewRow()
                    drCell("BatchGroup") = j
                    ' Material numbering starts again at 1 in each block, so a material has the
                    ' same No in every block.
                    drCell("No") = (md + 1)
                    drCell("MaterialCode") = docData.PrepareMatrixBatchData.MaterialInMatrixList(md).MaterialData.MaterialCode.ToString()
                    drCell("MaterialName") = docData.PrepareMatrixBatchData.MaterialInMatrixList(md).MaterialData.MaterialName.ToString()
                    drCell("UnitName") = docData.PrepareMatrixBatchData.MaterialInMatrixList(md).MaterialData.UnitLargeName.ToString()

                    For sColData = lPriceAndAmountCycle To sColIndexEndInCycle
                        ' The loop uses the same sColData index for this material's
                        ' MaterialInInventoryList as for the inventory captions. The amount at
                        ' position k is therefore printed under inventory k's column. Positions
                        ' past the end of the material's list print blank.
                        If sColData > docData.PrepareMatrixBatchData.MaterialInMatrixList(md).MaterialInInventoryList.Count - 1 Then
                            drCell("ColData" & (items + 1)) = ""
                        Else
                            ' Zero and negative amounts print as blank cells. Positive amounts use
                            ' two decimals with thousands separators, for example 1234.5 prints as
                            ' "1,234.50".
                            If docData.PrepareMatrixBatchData.MaterialInMatrixList(md).MaterialInInventoryList(sColData).DisplayAmount > 0 Then
                                drCell("ColData" & (items + 1)) = Format(docData.PrepareMatrixBatchData.MaterialInMatrixList(md).MaterialInInventoryList(sColData).DisplayAmount, "#,##0.00")
                            Else
                                drCell("ColData" & (items + 1)) = ""
                            End If

                        End If
                        items += 1
                    Next

                    drCell("SumAmount") = Format(docData.PrepareMatrixBatchData.MaterialInMatrixList(md).TotalDisplayAmount, "#,##0.00")
                    drCell("CurrentStock") = Format(docData.PrepareMatrixBatchData.MaterialInMatrixList(md).CurrentDisplayAmount, "#,##0.00")
                    ' Remaining stock is current minus total. For example, current 10 and total
                    ' 12.5 give "-2.50".
                    drCell("RemainStock") = Format(docData.PrepareMatrixBatchData.MaterialInMatrixList(md).CurrentDisplayAmount - docData.PrepareMatrixBatchData.MaterialInMatrixList(md).TotalDisplayAmount, "#,##0.00")

                    dtBatchDataTransfer.Rows.Add(drCell)

                    countColInRowSubMaterial += 1
                Next

            Next
        End If

        ' dtBatchTrnasferCol is added with its columns but no rows.
        myDs.Tables.Add(dtBatchTrnasferCol)
        myDs.Tables.Add(dtBatchDataTransfer)

        Return myDs

    End Function

    ''' <summary>
    ''' Builds a single dtDocDetail table with one row per material: number from 1, code, name,
    ''' total display amount and large-unit name. PricePerUnit, MaterialDiscount, MaterialVAT and
    ''' MaterialNetPrice are never assigned, so those cells stay DBNull.
    ''' </summary>
    Public Function GenarateDatasetForPrintSmall() As DataSet

        Dim myDs As DataSet = New DataSet
        'Creating DataTable Temp DocDetail
        Dim dtDocDetail As DataTable = New DataTable
        Dim drCell As DataRow

        'dtDocDetail
        dtDocDetail.Clear()
        dtDocDetail.TableName = "dtDocDetail"
        dtDocDetail.Columns.Add("No", GetType(String))
        dtDocDetail.Columns.Add("MaterialCode", GetType(String))
        dtDocDetail.Columns.Add("MaterialName", GetType(String))
        dtDocDetail.Columns.Add("Amount", GetType(Decimal))
        dtDocDetail.Columns.Add("PricePerUnit", GetType(Decimal))
        dtDocDetail.Columns.Add("UnitName", GetType(String))
        dtDocDetail.Columns.Add("MaterialDiscount", GetType(Decimal))
        dtDocDetail.Columns.Add("MaterialVAT", GetType(Decimal))
        dtDocDetail.Columns.Add("MaterialNetPrice", GetType(Decimal))

        If docData.PrepareMatrixBatchData.MaterialInMatrixList.Count > 0 Then

            For m As Integer = 0 To docData.PrepareMatrixBatchData.MaterialInMatrixList.Count - 1

                drCell = dtDocDetail.NewRow()

                drCell("No") = m + 1
                drCell("MaterialCode") = docData.PrepareMatrixBatchData.MaterialInMatrixList(m).MaterialData.MaterialCode.ToString
                drCell("MaterialName") = docData.PrepareMatrixBatchData.MaterialInMatrixList(m).MaterialData.MaterialName.ToString
                drCell("Amount") = Format(docData.PrepareMatrixBatchData.MaterialInMatrixList(m).TotalDisplayAmount, "#,##0.00")
                drCell("UnitName") = docData.PrepareMatrixBatchData.MaterialInMatrixList(m).MaterialData.UnitLargeName.ToString
                dtDocDetail.Rows.Add(drCell)

            Next
        End If
        myDs.Tables.Add(dtDocDetail)

        Return myDs

    End Function

    ''' <summary>
    ''' For block numbers 1 to 40 this returns 5 × (cycleIndex − 1), so block 3 gives 10. Any other
    ''' value matches no Case and returns 0. A 41st block, reached with more than 200 inventories,
    ''' would therefore start again at index 0.
    ''' </summary>
    Public Function SetColIndexStart(ByVal cycleIndex As Integer) As Integer
        Dim low As Integer
        Select Case cycleIndex
            Case 1
                low = 0
            Case 2
                low = 5
            Case 3
                low = 10
            Case 4
                low = 15
            Case 5
                low = 20
            Case 6
                low = 25
            Case 7
                low = 30
            Case 8
                low = 35
            Case 9
                low = 40
            Case 10
                low = 45
            Case 11
                low = 50
            Case 12
                low = 55
            Case 13
                low = 60
            Case 14
                low = 65
            Case 15
                low = 70
            Case 16
                low = 75
            Case 17
                low = 80
            Case 18
                low = 85
            Case 19
                low = 90
            Case 20
                low = 95
            Case 21
                low = 100
            Case 22
                low = 105
            Case 23
                low = 110
            Case 24
                low = 115
            Case 25
                low = 120
            Case 26
                low = 125
            Case 27
                low = 130
            Case 28
                low = 135
            Case 29
                low = 140
            Case 30
                low = 145
            Case 31
                low = 150
            Case 32
                low = 155
            Case 33
                low = 160
            Case 34
                low = 165
            Case 35
                low = 170
            Case 36
                low = 175
            Case 37
                low = 180
            Case 38
                low = 185
            Case 39
                low = 190
            Case 40
                low = 195

        End Select
        Return low

    End Function
    ''' <summary>
    ''' For block numbers 1 to 40 this returns 5 × cycleIndex − 1, so block 3 gives 14, which makes
    ''' each range exactly five indexes wide. Any other value returns 0.
    ''' </summary>
    Public Function SetColIndexEnd(ByVal cycleIndex As Integer) As Integer
        Dim uper As Integer
        Select Case cycleIndex
            Case 1
                uper = 4
            Case 2
                uper = 9
            Case 3
                uper = 14
            Case 4
                uper = 19
            Case 5
                uper = 24
            Case 6
                uper = 29
            Case 7
                uper = 34
            Case 8
                uper = 39
            Case 9
                uper = 44
            Case 10
                uper = 49
            Case 11
                uper = 54
            Case 12
                uper = 59
            Case 13
                uper = 64
            Case 14
                uper = 69
            Case 15
                uper = 74
            Case 16
                uper = 79
            Case 17
                uper = 84
            Case 18
                uper = 89
            Case 19
                uper = 94
            Case 20
                uper = 99
            Case 21
                uper = 104
            Case 22
                uper = 109
            Case 23
                uper = 114
            Case 24
                uper = 119
            Case 25
                uper = 124
            Case 26
                uper = 129
            Case 27
                uper = 134
            Case 28
                uper = 139
            Case 29
                uper = 144
            Case 30
                uper = 149
            Case 31
                uper = 154
            Case 32
                uper = 159
            Case 33
                uper = 164
            Case 34
                uper = 169
            Case 35
                uper = 174
            Case 36
                uper = 179
            Case 37
                uper = 184
            Case 38
                uper = 189
            Case 39
                uper = 194
            Case 40
                uper = 199

        End Select
        Return uper

    End Function
    ''' <summary>
    ''' Loads the caption list from Resources\Language02.xml under the application's physical path,
    ''' using the fixed arguments shown and the current langID. Any failure is swallowed, so the
    ''' page carries on without captions.
    ''' </summary>
    Public Sub SetLanguage()

        Try

            Dim langFilePath As String
            Dim langFileName As String
            langFileName = "Language02.xml"
            langFilePath = Request.PhysicalApplicationPath
            langFilePath = langFilePath & "\Resources\"
            langFilePath = langFilePath & langFileName
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10006, 3, -1, langID, langFilePath)

            ' GenarateDataset calls ToString on these six column headers, so they must be set
            ' before it runs. If the list has fewer than 11 entries, the exception is swallowed
            ' here and the headers stay Nothing.
            headerMaterialCode = ListLangData(5).Lang
            headerMaterialName = ListLangData(6).Lang
            headerUnitName = ListLangData(7).Lang
            headerSumAmount = ListLangData(8).Lang
            headerCurrentStock = ListLangData(9).Lang
            headerRemainStock = ListLangData(10).Lang

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends one entry to LogFiles\&lt;logFileName&gt;_yyyyMMdd.txt under the application root,
    ''' so each day gets a new file. It returns False if opening or writing the file throws.
    ''' Creating the directory happens outside the Try, so an exception there reaches the caller.
    ''' The callers in this page ignore the return value.
    ''' </summary>
    Public Function WriteErrorLogFile(ByVal errorFrom As String, ByVal errorString As String, ByVal logFileName As String) As Boolean
        Dim logFilePath As String = ""

        logFilePath = Request.PhysicalApplicationPath


        '================= Set Dir =================  

        Dim sSubDirFile As String = "LogFiles\"
        ' Create a new directory.  
        If Not System.IO.Directory.Exists(logFilePath & sSubDirFile & System.IO.Path.DirectorySeparatorChar) Then
            System.IO.Directory.CreateDirectory(logFilePath & sSubDirFile & System.IO.Path.DirectorySeparatorChar)
        End If
        '================= Set FileName =================
        Dim ErrorLogFileName As String = logFilePath & sSubDirFile & System.IO.Path.DirectorySeparatorChar & logFileName & "_" & Format(Now, "yyyyMMdd")
        ErrorLogFileName = ErrorLogFileName & ".txt"

        Try
            ' FileMode.Append creates the file if it is missing and writes at its end.
            ' FileShare.Write lets another writer open the same file while this one is open.
            Dim fs As System.IO.FileStream = New System.IO.FileStream(ErrorLogFileName, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.Write)
            Dim s As IO.StreamWriter = New System.IO.StreamWriter(fs)
            ' The time uses "hh", a 12-hour clock with no AM/PM marker, so morning and evening
            ' entries look the same.
            s.WriteLine("Error Message At " & Format(Now, "dd-MM-yyyy hh:mm"))
            s.WriteLine(errorFrom & ": ")
            s.WriteLine(errorString)
            s.WriteLine("")
            s.WriteLine("--------------------------------------------------------------------------------")
            ' Closing the writer flushes the buffered lines to the file.
            s.Close()
            fs.Close()

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Protected Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        ' This closes the connection opened at the start of Page_Load and runs at the end of every
        ' request.
        objCnn.Close()
    End Sub

End Class
