''' <summary>
''' Tests Attachment's shared and instance methods on attachments created with documents through
''' NewDocument and NewAttachment. The first test lists, counts, updates, flags and deletes one
''' document's attachments, and a second document's attachment shows that these calls stay on their
''' own message. The second test shows that an attachment with no folder name is left out of
''' GetAttachmentCount.
''' </summary>
Public Class AttachmentTests
    Inherits DbTest

    <Fact>
    Public Sub AttachmentsAreListedCountedAndUpdated()
        NewDocument("Other", 0, NewAttachment("x.pdf", 1))
        ' The second attachment gets " " as its third argument. GetAttachmentCount below counts
        ' one of the two attachments, while GetAllAttachmentCount counts both.
        Dim loDoc As VMsgDocument = NewDocument("Doc", 1, NewAttachment("a.pdf", 1), NewAttachment("b.PDF", 2, " "))
        Dim liMsg As Integer = loDoc.LeafID
        Dim loListed() As Attachment = New Message(liMsg).Attachments.Cast(Of Attachment).ToArray()
        Assert.Equal({"a.pdf", "b.PDF"}, loListed.Select(Function(a) a.AttachedFileName))
        Assert.Equal("files/a.pdf", loListed(0).Attachment)
        Dim liFirst As Integer = loListed(0).AttachID, liSecond As Integer = loListed(1).AttachID

        Assert.Equal(1, CInt(Attachment.GetAttachmentCount(liMsg)))
        Assert.Equal(2, CInt(Attachment.GetAllAttachmentCount(liMsg)))
        ' The highest AttachID for "pdf" is the second attachment's, and an extension with no
        ' attachment gives 0.
        Assert.Equal(liSecond, CInt(Attachment.GetMaxAttachID(liMsg, "pdf")))
        Assert.Equal(0, CInt(Attachment.GetMaxAttachID(liMsg, "dwg")))

        ' This one instance supplies only Remarks; each Update call writes to the attachment whose
        ' id it is given, here the first.
        Dim loAttach As New Attachment With {.Remarks = "checked"}
        loAttach.Update(liFirst, "plans")
        loAttach.UpdateRemarks(liFirst)
        loAttach.UpdateAttachOrder(liFirst, 7)
        loAttach.UpdateVitualPath(liFirst, "/v/a.pdf")
        loAttach.UpdateCMSPath(liFirst, "cms/a.pdf")
        loAttach.UpdateDocCategory(liFirst, Attachment.enDocCategory.Suggested)
        ' The check is False before any flag is set. After the second attachment is flagged it is
        ' True for the message, even though the first attachment's own flag stays 0.
        Assert.False(loAttach.CheckUploadedByAutoDCR(liMsg, 1))
        loAttach.UpdateUploadedByAutoDCRFlag(liSecond, 1)
        Assert.True(loAttach.CheckUploadedByAutoDCR(liMsg, 1))
        Dim loRow As DataRow = loAttach.GetDetailsByAtatchedId(liFirst).Tables(0).Rows(0)
        Assert.Equal({"plans", "checked", "/v/a.pdf", "cms/a.pdf"},
                     {CStr(loRow("FolderName")), CStr(loRow("Remarks")), CStr(loRow("VirtualPath")), CStr(loRow("CMSPath"))})
        ' The Suggested category is expected to be stored as 3.
        Assert.Equal({7, 3, 0}, {CInt(loRow("AttachOrder")), CInt(loRow("DocCategory")), CInt(loRow("IsUploadedByAutoDCR"))})

        Dim liFlow As Integer = CType(loDoc.MessageFlows(0), CSWorkFlow.VMsgFlow).FlowId
        ' UpdaterevFlowId writes 33 into the PrevFlowId of the document's first flow.
        loAttach.UpdaterevFlowId(liFlow, liMsg, 33)
        Assert.Equal(33, CInt(Sql("SELECT PrevFlowId FROM Message_Flow WHERE FlowId = @p0", liFlow).Rows(0)(0)))

        loAttach.DeleteAttachmentByAttachId(liSecond)
        Assert.Equal(1, CInt(Attachment.GetAllAttachmentCount(liMsg)))
        ' The other document's attachment row is expected to remain after the delete.
        Assert.Equal(1, Count("Message_Flow_Attachments", "MsgId <> @p0", liMsg))
    End Sub

    <Fact>
    Public Sub AttachmentWithNoFolderIsNotCounted()
        Dim loNoFolder As Attachment = NewAttachment("a.pdf", 1)
        loNoFolder.FolderName = Nothing
        Dim loDoc As VMsgDocument = NewDocument("Doc", 0, loNoFolder, NewAttachment("b.pdf", 2, "letters"))
        Assert.Equal(1, CInt(Attachment.GetAttachmentCount(loDoc.LeafID)))
    End Sub
End Class
