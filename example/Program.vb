' Creates two document messages, one with an attachment, reads one back and lists the documents.
' Run it through stubs/with-postgres.sh, which starts the database and sets DataSource.
Module Program
    Function Main() As Integer
        Dim loPlan As New VMsgDocument With {.Subject = "Building plan, plot 12", .MsgBody = "Plan for approval", .Remarks = "first submission"}
        loPlan.Attachments.Add(New Attachment With {.Attachment = "plans/plot12.pdf", .AttachedFileName = "plot12.pdf",
                                                    .Extension = "pdf", .AttachSize = 2048, .AttachedOn = Now, .FolderName = "plans"})
        ' Nothing is checked after this call; the loop below reads VErr on both documents.
        loPlan.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)

        Dim loNotice As New VMsgDocument With {.Subject = "Site notice, plot 12", .MsgBody = "Notice of site visit"}
        loNotice.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)
        ' The first document with VErr set ends the program with exit code 1, before anything is
        ' read back or listed.
        For Each loDoc As VMsgDocument In {loPlan, loNotice}
            If loDoc.VErr IsNot Nothing Then
                Console.Error.WriteLine("Could not create """ & loDoc.Subject & """: " & loDoc.VErr.Description)
                Return 1
            End If
        Next

        ' A fresh instance reads the plan by the LeafID its creation set, so the subject, thread
        ' and attachments printed come from the stored rows.
        Dim loRead As VMsgDocument = New VMsgDocument().GetDocumentById(loPlan.LeafID)
        Console.WriteLine("Document " & loRead.DocID & ": " & loRead.Subject & " (thread " & loRead.Thread.LeafID & ")")
        For Each loAttach As Attachment In loRead.Attachments
            Console.WriteLine("  attachment " & loAttach.AttachedFileName & " (" & loAttach.AttachSize & " bytes)")
        Next

        Console.WriteLine("Documents:")
        ' The named arguments sort the list by Msg.MsgId in ascending order.
        For Each loRow As DataRow In VMsgDocument.GetMessageDocument(psSortBy:="Msg.MsgId", pbSortAscending:=True).Rows
            Console.WriteLine("  " & CStr(loRow("MsgId")) & "  " & CStr(loRow("Subject")) & "  state " & CStr(loRow("State")))
        Next
        ' Exit code 0 is reached only when both documents were created without VErr.
        Return 0
    End Function
End Module
