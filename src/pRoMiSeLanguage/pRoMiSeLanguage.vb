Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Lang As String = ""
    End Class

    Public Class pRoMiSeLanguage

        'The texts of one page and group in one language, in the order of the file; itemID -1 gives all of them
        Public Shared Function ListLangInfo(ByVal pageID As Integer, ByVal groupID As Integer, ByVal itemID As Integer, ByVal langID As Integer, ByVal path As String) As List(Of Language_Data)
            Dim list As New List(Of Language_Data)
            Dim doc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(path)
            For Each page In doc.Root.Elements("Page").Where(Function(p) CInt(p.@ID) = pageID)
                For Each group In page.Elements("Group").Where(Function(g) CInt(g.@ID) = groupID)
                    For Each item In group.Elements("Item").Where(Function(i) itemID = -1 OrElse CInt(i.@ID) = itemID)
                        list.Add(New Language_Data With {.Lang = item.Attribute("L" & langID).Value})
                    Next
                Next
            Next
            Return list
        End Function

    End Class

End Namespace
