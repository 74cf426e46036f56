' Stand-in for the maker's CoServer component: the error holder that the message classes fill,
' and object categories read from table ObjectCategory.
Namespace CoServer
    Public Class VError
        Public Code As Long
        Public Description As String = ""

        Public Sub SetErrorMsg(ByVal plCode As Long, ByVal psDescription As String)
            Code = plCode
            Description = psDescription
        End Sub
    End Class

    Public Class ObjectCategory
        Public CategoryID As Long
        Public CategoryName As String

        ''' <summary>
        ''' The category of that id, or Nothing when there is none.
        ''' </summary>
        Public Function GetObjectCategoryByID(ByVal plCategoryID As Long) As ObjectCategory
            Dim loTable As DataTable = RALNETEC.DataAccess.clsDataAccessFunctions.GetData(
                "SELECT CategoryID, CategoryName FROM ObjectCategory WHERE CategoryID = @id", "",
                New Dictionary(Of String, Object) From {{"id", plCategoryID}}).Tables(0)
            If loTable.Rows.Count = 0 Then Return Nothing
            Return New ObjectCategory With {.CategoryID = CLng(loTable.Rows(0)("CategoryID")),
                                            .CategoryName = loTable.Rows(0)("CategoryName").ToString()}
        End Function
    End Class
End Namespace
