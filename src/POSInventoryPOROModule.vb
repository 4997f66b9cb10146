Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSInventoryPOROModule
    ''' <summary>
    ''' One DocumentType row of the inventory. PrinterNameForAutoCreateRequestBatch is the printer
    ''' name taken from the DocumentType table.
    ''' </summary>
    Public Class DocumentTypeFromTransferGroup_Data
        Public DocumentTypeID As Integer
        Public PrinterNameForAutoCreateRequestBatch As String
    End Class

    ''' <summary>The header of a request batch or of a prepare batch.</summary>
    Public Class DocumentBatch_Data
        Public DocumentBatchID As Integer
        Public DocumentShopID As Integer
        Public BatchNumber As String
        Public BatchRefNumber As String
        Public BatchDate As Date
        Public BatchDeliveryDate As Date
        Public BatchNote As String
        Public InsertBatchStaffID As Integer
        Public UpdateBatchStaffID As Integer
        Public ApproveBatchStaffID As Integer
        Public CancelBatchStaffID As Integer
    End Class

    ''' <summary>A requesting inventory of a batch, with the amount of one material where that is meant.</summary>
    Public Class InventoryInBatch_Data
        Public InventoryID As Integer
        Public InventoryName As String
        Public DisplayAmount As Decimal
    End Class

    Public Class Material_Data
        Public MaterialID As Integer
        Public MaterialCode As String
        Public MaterialName As String
        Public UnitLargeName As String
    End Class

    ''' <summary>One material of the prepare matrix, with its amount for each inventory of InventoryListInBatch, in that order.</summary>
    Public Class ListMaterialDetail_Data
        Public MaterialData As New Material_Data
        Public MaterialInInventoryList As New List(Of InventoryInBatch_Data)
        ''' <summary>
        ''' TotalDisplayAmount is the sum of the DisplayAmount values in MaterialInInventoryList.
        ''' CurrentDisplayAmount is the MaterialStock amount of the batch's own inventory, or 0 when
        ''' it has no stock row. Both are filled by RequestPrepareBatch_LoadDocumentBatchDetail.
        ''' </summary>
        Public TotalDisplayAmount As Decimal
        Public CurrentDisplayAmount As Decimal
    End Class

    Public Class PrepareMatrixBatch_Data
        Public BatchData As New DocumentBatch_Data
        ''' <summary>
        ''' The matrix columns. They are taken from the rows of the first material, and every
        ''' material's MaterialInInventoryList holds the same inventories in the same order.
        ''' </summary>
        Public InventoryListInBatch As New List(Of InventoryInBatch_Data)
        Public MaterialInMatrixList As New List(Of ListMaterialDetail_Data)
    End Class

    Public Class RequestAndPrepareBatch_Data
        Public RequestBatchData As New DocumentBatch_Data
        Public PrepareMatrixBatchData As New PrepareMatrixBatch_Data
    End Class

    Public Class POSInventoryPOROModule
        ''' <summary>
        ''' These are the values stored in DocumentBatch.BatchType. InsertBatch picks the RB or PB
        ''' number prefix from them, and LoadBatch filters on them.
        ''' </summary>
        Private Const RequestBatchType As Integer = 1, PrepareBatchType As Integer = 2
        Private ReadOnly objDB As CDBUtil
        Private ReadOnly objCnn As MySqlConnection
        ''' <summary>
        ''' staffID is written as InsertStaffID of every batch this instance creates. inventoryID is
        ''' used only by TransferGroup_ListAllTransferGroupDocument, because
        ''' Batch_AutoCreateRequestBatchAndPrepareBatch takes its own inventoryID parameter.
        ''' </summary>
        Private ReadOnly staffID As Integer, inventoryID As Integer

        ''' <summary>
        ''' langID is accepted but is not stored.
        ''' </summary>
        Public Sub New(objDB As CDBUtil, objCnn As MySqlConnection, staffID As Integer, inventoryID As Integer, langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.staffID = staffID
            Me.inventoryID = inventoryID
        End Sub

        ''' <summary>The document types of this inventory, each in the list of its group. shopIdOfBatch gets the inventory's ID.</summary>
        Public Sub TransferGroup_ListAllTransferGroupDocument(transferGroup As List(Of DocumentTypeFromTransferGroup_Data), borrowGroup As List(Of DocumentTypeFromTransferGroup_Data),
                                                             prepareGroup As List(Of DocumentTypeFromTransferGroup_Data), returnGroup As List(Of DocumentTypeFromTransferGroup_Data), ByRef shopIdOfBatch As String)
            ' A row's list index is TransferGroup - 1, so group 1 goes to transfer, 2 to borrow, 3
            ' to prepare and 4 to return. A row with group 3 lands in groups(2), which is
            ' prepareGroup. A TransferGroup outside 1 to 4 throws out of this Sub, because it has
            ' no Try. The lists are appended to and are not cleared.
            Dim groups() As List(Of DocumentTypeFromTransferGroup_Data) = {transferGroup, borrowGroup, prepareGroup, returnGroup}
            For Each dr As DataRow In objDB.List("SELECT DocumentTypeID, TransferGroup, PrinterNameForAutoCreateRequestBatch FROM DocumentType WHERE ShopID = @p0 ORDER BY DocumentTypeID", objCnn, inventoryID).Rows
                groups(dr("TransferGroup") - 1).Add(New DocumentTypeFromTransferGroup_Data With {.DocumentTypeID = dr("DocumentTypeID"), .PrinterNameForAutoCreateRequestBatch = dr("PrinterNameForAutoCreateRequestBatch")})
            Next
            ' Set only after every row has been added, so a thrown exception leaves shopIdOfBatch
            ' unchanged.
            shopIdOfBatch = CStr(inventoryID)
        End Sub

        ''' <summary>
        ''' Groups the requests of this document type that wait on the inventory and are in no batch yet into a new
        ''' request batch, and their amounts per material and requesting inventory into a new prepare batch. With no
        ''' such request both batches are left with zero IDs. False, with resultText set, on a database error.
        ''' </summary>
        Public Function Batch_AutoCreateRequestBatchAndPrepareBatch(documentTypeID As Integer, inventoryID As Integer, batchDate As Date, langID As Integer,
                                                                   ByRef requestBatch As DocumentBatch_Data, ByRef prepareBatch As DocumentBatch_Data, ByRef resultText As String) As Boolean
            ' A request waits while its RequestBatchID is 0. The same condition, with @p0 as the
            ' inventory and @p1 as the type, both gathers the IDs for the note and marks the
            ' documents in the UPDATE.
            Const waiting As String = " WHERE ToShopID = @p0 AND DocumentTypeID = @p1 AND RequestBatchID = 0"
            ' Both outputs are replaced first. The no-request and failure paths then return empty
            ' batches whose IDs are 0, not the caller's objects.
            requestBatch = New DocumentBatch_Data
            prepareBatch = New DocumentBatch_Data
            Try
                ' An aggregate without GROUP BY always returns one row. For waiting documents 12
                ' and 15 it gives IDs "12, 15" and the earlier DueDate. When nothing matches, both
                ' columns are NULL.
                Dim waitingRequests As DataRow = objDB.List("SELECT GROUP_CONCAT(CAST(DocumentID AS CHAR) ORDER BY DocumentID SEPARATOR ', ') AS IDs, MIN(DueDate) AS DueDate FROM Document" & waiting, objCnn, inventoryID, documentTypeID).Rows(0)
                ' Nothing is waiting, so no transaction is started and the empty batches are
                ' returned with True.
                If IsDBNull(waitingRequests("IDs")) Then Return True
                Dim note As String = "Requests " & waitingRequests("IDs")
                ' The transaction is driven by plain SQL on the shared connection, so every
                ' command up to COMMIT or ROLLBACK belongs to it.
                objDB.sqlExecute("START TRANSACTION", objCnn)
                Try
                    ' The request batch is inserted first because its ID is needed for marking the
                    ' documents and as the prepare batch's RequestBatchID.
                    Dim requestID As Integer = InsertBatch(RequestBatchType, documentTypeID, 0, inventoryID, batchDate, waitingRequests("DueDate"), note)
                    ' @p2 is appended after the WHERE clause's @p0 and @p1, so the values must be
                    ' given in the order inventory, type, requestID.
                    objDB.sqlExecute("UPDATE Document SET RequestBatchID = @p2" & waiting, objCnn, inventoryID, documentTypeID, requestID)
                    Dim prepareID As Integer = InsertBatch(PrepareBatchType, documentTypeID, requestID, inventoryID, batchDate, waitingRequests("DueDate"), note)
                    ' Must run after the UPDATE above, because it selects documents by their new
                    ' RequestBatchID. It sums every detail line per requesting shop and material.
                    ' Two documents from shop 7 with 2 and 1.5 of material 3 give one row with
                    ' amount 3.5.
                    objDB.sqlExecute("INSERT INTO BatchDetail (DocumentBatchID, ShopID, MaterialID, Amount) SELECT @p0, d.ShopID, dd.MaterialID, SUM(dd.Amount) " &
                                     "FROM Document d JOIN DocDetail dd ON dd.DocumentID = d.DocumentID WHERE d.RequestBatchID = @p1 GROUP BY d.ShopID, dd.MaterialID", objCnn, prepareID, requestID)
                    ' Each batch's BatchRefNumber becomes the other batch's BatchNumber. This has
                    ' to come after both InsertBatch calls, because each call sets its BatchNumber
                    ' only after its insert.
                    objDB.sqlExecute("UPDATE DocumentBatch r JOIN DocumentBatch p ON p.DocumentBatchID = @p1 SET r.BatchRefNumber = p.BatchNumber, p.BatchRefNumber = r.BatchNumber WHERE r.DocumentBatchID = @p0", objCnn, requestID, prepareID)
                    objDB.sqlExecute("COMMIT", objCnn)
                    ' These reads run after COMMIT. If one fails, the outer Catch returns False,
                    ' but both batches and the marked documents stay saved.
                    requestBatch = LoadBatch("DocumentBatchID = @p0", requestID)
                    prepareBatch = LoadBatch("DocumentBatchID = @p0", prepareID)
                Catch
                    ' The batch is rolled back and the exception is rethrown, so the outer Catch
                    ' reports its message. If ROLLBACK itself throws, that exception is the one
                    ' reported.
                    objDB.sqlExecute("ROLLBACK", objCnn)
                    Throw
                End Try
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        Private Function InsertBatch(batchType As Integer, documentTypeID As Integer, requestBatchID As Integer, inventoryID As Integer, batchDate As Date, deliveryDate As Object, note As String) As Integer
            ' The INSERT and LAST_INSERT_ID run in one batch on the same connection, so the ID
            ' read is the one just inserted. deliveryDate is an Object so that a DBNull
            ' MIN(DueDate) passes through as NULL.
            Dim batchID As Integer = objDB.List("INSERT INTO DocumentBatch (DocumentShopID, BatchType, DocumentTypeID, RequestBatchID, BatchDate, BatchDeliveryDate, BatchNote, InsertStaffID) " &
                                                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7); SELECT LAST_INSERT_ID()", objCnn, inventoryID, batchType, documentTypeID, requestBatchID, batchDate, deliveryDate, note, staffID).Rows(0)(0)
            ' The number is RB or PB, then batchDate as yyMMdd, then "-", then the ID padded to
            ' five digits. ID 42 ends in "-00042", while an ID above 99999 keeps all its digits.
            ' InvariantCulture keeps the date digits independent of the server culture.
            objDB.sqlExecute("UPDATE DocumentBatch SET BatchNumber = @p1 WHERE DocumentBatchID = @p0", objCnn, batchID,
                             If(batchType = RequestBatchType, "RB", "PB") & batchDate.ToString("yyMMdd", Globalization.CultureInfo.InvariantCulture) & "-" & batchID.ToString("00000"))
            Return batchID
        End Function

        Private Function LoadBatch(sqlWhere As String, ParamArray values() As Object) As DocumentBatch_Data
            ' sqlWhere is concatenated into the SQL, so callers put @pN placeholders in it and
            ' pass the values in that order. Only the first matching row is read, and no match
            ' makes Rows(0) throw.
            Dim dr As DataRow = objDB.List("SELECT * FROM DocumentBatch WHERE " & sqlWhere, objCnn, values).Rows(0)
            Return New DocumentBatch_Data With {
                .DocumentBatchID = dr("DocumentBatchID"), .DocumentShopID = dr("DocumentShopID"), .BatchNumber = dr("BatchNumber"), .BatchRefNumber = dr("BatchRefNumber"),
                .BatchDate = dr("BatchDate"), .BatchDeliveryDate = If(IsDBNull(dr("BatchDeliveryDate")), Nothing, dr("BatchDeliveryDate")), .BatchNote = dr("BatchNote"),
                .InsertBatchStaffID = dr("InsertStaffID"), .UpdateBatchStaffID = dr("UpdateStaffID"), .ApproveBatchStaffID = dr("ApproveStaffID"), .CancelBatchStaffID = dr("CancelStaffID")}
        End Function

        ''' <summary>
        ''' Loads the request batch (documentBatchID, documentShopID) and the prepare batch made from the request batch
        ''' (requestBatchID, requestShopID) into docData, with the prepare matrix: every material of the prepare batch
        ''' with its amount for every requesting inventory, its total and the stock the batch's inventory holds now.
        ''' </summary>
        Public Function RequestPrepareBatch_LoadDocumentBatchDetail(documentBatchID As Integer, documentShopID As Integer, requestBatchID As Integer, requestShopID As Integer,
                                                                   ByRef docData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
            Try
                ' Matching documentShopID and BatchType as well as the ID means a batch of another
                ' shop or type is not found, and the method then returns False.
                docData.RequestBatchData = LoadBatch("DocumentBatchID = @p0 AND DocumentShopID = @p1 AND BatchType = @p2", documentBatchID, documentShopID, RequestBatchType)
                ' The prepare batch is found through its RequestBatchID. If several match,
                ' LoadBatch takes the first.
                Dim matrix As New PrepareMatrixBatch_Data With {.BatchData = LoadBatch("RequestBatchID = @p0 AND DocumentShopID = @p1 AND BatchType = @p2", requestBatchID, requestShopID, PrepareBatchType)}
                Dim material As ListMaterialDetail_Data = Nothing
                ' The query crosses every distinct material of the batch with every distinct
                ' requesting shop, so each material gets a row for each shop. IFNULL fills the
                ' missing cells with 0. With materials A and B, shops 3 and 5, and only A at shop
                ' 3 = 2, the rows are A/3 2, A/5 0, B/3 0 and B/5 0. Sorting by material keeps the
                ' rows of one material together, with the shops in the same order for each
                ' material.
                For Each dr As DataRow In objDB.List(
                    "SELECT m.MaterialID, m.MaterialCode, m.MaterialName, m.UnitLargeName, s.ShopID, s.ShopName, IFNULL(bd.Amount, 0) AS Amount, IFNULL(st.Amount, 0) AS Stock " &
                    "FROM (SELECT DISTINCT MaterialID FROM BatchDetail WHERE DocumentBatchID = @p0) xm CROSS JOIN (SELECT DISTINCT ShopID FROM BatchDetail WHERE DocumentBatchID = @p0) xs " &
                    "JOIN Materials m ON m.MaterialID = xm.MaterialID JOIN ShopData s ON s.ShopID = xs.ShopID " &
                    "LEFT JOIN BatchDetail bd ON bd.DocumentBatchID = @p0 AND bd.MaterialID = xm.MaterialID AND bd.ShopID = xs.ShopID " &
                    "LEFT JOIN MaterialStock st ON st.ShopID = @p1 AND st.MaterialID = xm.MaterialID ORDER BY m.MaterialCode, m.MaterialID, s.ShopID",
                    objCnn, matrix.BatchData.DocumentBatchID, matrix.BatchData.DocumentShopID).Rows
                    ' This relies on the ORDER BY: a new entry starts whenever the MaterialID
                    ' changes from the previous row.
                    If material Is Nothing OrElse material.MaterialData.MaterialID <> dr("MaterialID") Then
                        material = New ListMaterialDetail_Data With {.CurrentDisplayAmount = dr("Stock"), .MaterialData = New Material_Data With {
                            .MaterialID = dr("MaterialID"), .MaterialCode = dr("MaterialCode"), .MaterialName = dr("MaterialName"), .UnitLargeName = dr("UnitLargeName")}}
                        matrix.MaterialInMatrixList.Add(material)
                    End If
                    ' Columns are collected only while the first material is being read. The cross
                    ' join gives every later material the same shops, so one pass is enough.
                    If matrix.MaterialInMatrixList.Count = 1 Then matrix.InventoryListInBatch.Add(New InventoryInBatch_Data With {.InventoryID = dr("ShopID"), .InventoryName = dr("ShopName")})
                    material.MaterialInInventoryList.Add(New InventoryInBatch_Data With {.InventoryID = dr("ShopID"), .InventoryName = dr("ShopName"), .DisplayAmount = dr("Amount")})
                    ' For amounts 2, 1 and 0 across three shops, the total is 3.
                    material.TotalDisplayAmount += dr("Amount")
                Next
                ' Assigned only after the loop, so a failure keeps the old matrix.
                ' RequestBatchData, however, may already have been replaced by then.
                docData.PrepareMatrixBatchData = matrix
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function
    End Class
End Namespace
