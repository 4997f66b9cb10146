Namespace pRoMiSeLanguage
    Public Class Language_Data
        Public Lang As String
    End Class

    Public Class pRoMiSeLanguage
        ''' <summary>
        ''' The texts of one page section in one language, in file order, from a file laid out as
        ''' Language/@ID > Page/@ID > Section/@ID > Text/@ID. A textID of -1 gives every text of the section.
        ''' </summary>
        Public Shared Function ListLangInfo(pageID As Integer, sectionID As Integer, textID As Integer, langID As Integer, xmlPath As String) As List(Of Language_Data)
            Dim doc As XDocument
            Using file As IO.Stream = IO.File.OpenRead(xmlPath)
                doc = XDocument.Load(file)
            End Using
            Return (From t In doc.Root.Elements("Page").Elements("Section").Elements("Text")
                    Where CInt(doc.Root.@ID) = langID AndAlso CInt(t.Parent.Parent.@ID) = pageID AndAlso
                          CInt(t.Parent.@ID) = sectionID AndAlso (textID = -1 OrElse CInt(t.@ID) = textID)
                    Select New Language_Data With {.Lang = t.Value}).ToList()
        End Function
    End Class
End Namespace
