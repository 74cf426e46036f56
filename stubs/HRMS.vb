' Stand-in for the maker's HRMS component: experts and consumers are rows of table Person, told
' apart by PersonSubClsID. Message reads ClassId and LeafId of what they return.
Namespace HRMS
    Public Class Person
        Public Enum PersonType
            PT_EXPERT = 1
            PT_CONSUMER = 2
        End Enum

        Public ClassId As Long
        Public LeafId As Long

        ' Fills poPerson from the Person row of that id and kind; Nothing when there is none.
        Protected Shared Function Load(Of T As Person)(ByVal poPerson As T, ByVal plId As Long, ByVal penType As PersonType,
                                                      ByVal psDataSource As String) As T
            Dim loTable As DataTable = RALNETEC.DataAccess.clsDataAccessFunctions.GetData(
                "SELECT PersonClsID, PersonId FROM Person WHERE PersonId = @id AND PersonSubClsID = @type", "",
                New Dictionary(Of String, Object) From {{"id", plId}, {"type", CInt(penType)}}, psDataSource).Tables(0)
            If loTable.Rows.Count = 0 Then Return Nothing
            poPerson.ClassId = CLng(loTable.Rows(0)("PersonClsID"))
            poPerson.LeafId = CLng(loTable.Rows(0)("PersonId"))
            Return poPerson
        End Function
    End Class

    Public Class Expert
        Inherits Person

        Public Function GetExpertByID(ByVal plId As Long, ByVal psDataSource As String) As Expert
            Return Load(New Expert, plId, PersonType.PT_EXPERT, psDataSource)
        End Function
    End Class

    Public Class Consumer
        Inherits Person

        Public Function GetConsumerByID(ByVal plId As Long) As Consumer
            Return Load(New Consumer, plId, PersonType.PT_CONSUMER, "DataSource")
        End Function
    End Class
End Namespace
