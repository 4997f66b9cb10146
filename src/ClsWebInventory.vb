Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace ClsWebInventory
    Public Class Shop_Data
        Public ShopID As Integer
        Public ShopName As String
    End Class

    Public Class Staff_Data
        Public StaffID As Integer
        Public StaffFirstName As String
        Public StaffLastName As String
    End Class

    Public Class Shops
        ''' <summary>Fills shopList with every inventory. On a database error, errMsg holds its message.</summary>
        Public Shared Function InventoryDefault(objDB As CDBUtil, objCnn As MySqlConnection, shopList As List(Of Shop_Data), ByRef errMsg As String) As Boolean
            ' Rows are appended to the caller's list and are not replaced, so a second call on the
            ' same list adds every shop again. A failure partway leaves the rows added before it
            ' in the list.
            Try
                For Each dr As DataRow In objDB.List("SELECT ShopID, ShopName FROM ShopData ORDER BY ShopID", objCnn).Rows
                    ' A NULL ShopName can't convert to String. The resulting exception goes to the
                    ' Catch and is reported through errMsg.
                    shopList.Add(New Shop_Data With {.ShopID = dr("ShopID"), .ShopName = dr("ShopName")})
                Next
                Return True
            Catch ex As Exception
                errMsg = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class Staffs
        ''' <summary>Fills staffData with the staff's names. False, with resultText set, when there is no such staff.</summary>
        Public Shared Function StaffInfo(objDB As CDBUtil, objCnn As MySqlConnection, staffID As Integer, ByRef staffData As Staff_Data, ByRef resultText As String) As Boolean
            ' staffData is assigned only on success. When the staff is not found, or the query
            ' fails, the caller's object is left as it was.
            Try
                Dim dt As DataTable = objDB.List("SELECT StaffFirstName, StaffLastName FROM StaffData WHERE StaffID = @p0", objCnn, staffID)
                If dt.Rows.Count = 0 Then
                    resultText = "Staff " & staffID & " not found"
                    Return False
                End If
                ' If several rows share the StaffID, only the first one is read.
                staffData = New Staff_Data With {.StaffID = staffID, .StaffFirstName = dt.Rows(0)("StaffFirstName"), .StaffLastName = dt.Rows(0)("StaffLastName")}
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function
    End Class
End Namespace
