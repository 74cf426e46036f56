' Stand-in for the maker's CSWorkFlow component: the flows of a message, rows of Message_Flow.
' The flow's targets (Message_Flow_Target) belong to the workflow and are written by it, not here.
Namespace CSWorkFlow
    Public Class VMsgFlow
        Public MsgId As Integer
        Public FlowId As Integer

        ''' <summary>
        ''' Inserts the Message_Flow row of MsgId and takes its key into FlowId.
        ''' </summary>
        Public Sub Create()
            FlowId = CInt(RALNETEC.DataAccess.clsDataAccessFunctions.GetData(
                "INSERT INTO Message_Flow(MsgId) VALUES (@msg) RETURNING FlowId", "",
                New Dictionary(Of String, Object) From {{"msg", MsgId}}).Tables(0).Rows(0)(0))
        End Sub

        ''' <summary>
        ''' Deletes the flow's targets and the flow.
        ''' </summary>
        Public Sub DeleteFlow()
            RALNETEC.DataAccess.clsDataAccessFunctions.GetData(
                "DELETE FROM Message_Flow_Target WHERE FlowId = @flow; DELETE FROM Message_Flow WHERE FlowId = @flow", "",
                New Dictionary(Of String, Object) From {{"flow", FlowId}})
        End Sub

        Public Shared Function GetFlowOfMessage(ByVal plMsgId As Long) As ArrayList
            Dim loFlows As New ArrayList
            Dim loTable As DataTable = RALNETEC.DataAccess.clsDataAccessFunctions.GetData(
                "SELECT FlowId, MsgId FROM Message_Flow WHERE MsgId = @msg ORDER BY FlowId", "",
                New Dictionary(Of String, Object) From {{"msg", plMsgId}}).Tables(0)
            For Each loRow As DataRow In loTable.Rows
                loFlows.Add(New VMsgFlow With {.FlowId = CInt(loRow("FlowId")), .MsgId = CInt(loRow("MsgId"))})
            Next
            Return loFlows
        End Function
    End Class
End Namespace
