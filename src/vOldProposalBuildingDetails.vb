' Holds the building, floor, flat and shop counts of an old proposal as one row of
' OldProposalBuildingDetails, linked to its proposal through ProposalId. Callers fill the
' properties, then call SaveOldProposalBuildingDetails to insert a row or Update to rewrite the
' counts of an existing one. GetBuildingDetails reads a proposal's rows back as a DataSet.
Imports System.Text
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions

Public Class vOldProposalBuildingDetails
    Private miProposalId As Integer
    Private msBuildingCount As String
    Private msFloorCount As String
    Private msFlatCount As String
    Private msShopCount As String
    Private miId As Integer

    Public Property Id() As Integer
        Get
            Return miId
        End Get
        Set(ByVal Value As Integer)
            miId = Value
        End Set
    End Property


    Public Property ProposalId() As Integer
        Get
            Return miProposalId
        End Get
        Set(ByVal Value As Integer)
            miProposalId = Value
        End Set
    End Property


    Public Property BuildingCount() As String
        Get
            Return msBuildingCount
        End Get
        Set(ByVal Value As String)
            msBuildingCount = Value
        End Set
    End Property

    Public Property FloorCount() As String
        Get
            Return msFloorCount
        End Get
        Set(ByVal Value As String)
            msFloorCount = Value
        End Set
    End Property


    Public Property FlatCount() As String
        Get
            Return msFlatCount
        End Get
        Set(ByVal Value As String)
            msFlatCount = Value
        End Set
    End Property

    Public Property ShopCount() As String
        Get
            Return msShopCount
        End Get
        Set(ByVal Value As String)
            msShopCount = Value
        End Set
    End Property


    ''' <summary>
    ''' The counts are strings passed through GetQuote, while ProposalId is written unquoted. The
    ''' value AddData returns is stored in Id, so Update can be called later with that Id.
    ''' </summary>
    Public Sub SaveOldProposalBuildingDetails()
        Dim lsSQL As String
        lsSQL = ""

        lsSQL = lsSQL & "INSERT INTO OldProposalBuildingDetails(" & _
          "ProposalId,BuildingCount,FloorCount,FlatCount,ShopCount  " & _
          ") VALUES(" & _
          ProposalId & ", " & _
          GetQuote(BuildingCount) & ", " & _
          GetQuote(FloorCount) & ", " & _
          GetQuote(FlatCount) & ", " & _
          GetQuote(ShopCount) & _
          ")"
        Id = AddData(lsSQL, "OldProposalBuildingDetails")
    End Sub

    ''' <summary>
    ''' Returns every row for the proposal, which may be none or several, in the first table of the
    ''' DataSet.
    ''' </summary>
    Public Shared Function GetBuildingDetails(ByVal piProposalID As Long) As DataSet
        Dim lsSQL As New StringBuilder(350)
        lsSQL.Append("SELECT Id, ProposalId, BuildingCount, FloorCount, FlatCount, ShopCount ").
            Append("FROM OldProposalBuildingDetails ").
            Append("WHERE ProposalId = " & piProposalID)
        Return GetData(lsSQL.ToString)
    End Function
    ''' <summary>
    ''' The row must match both piId and the current ProposalId, so a row belonging to another
    ''' proposal is not changed. Errors are written with ErrorLog instead of being thrown, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function Update(ByVal piId As Integer)
        Dim lsSql As String
        Try
            lsSql = " Update  OldProposalBuildingDetails Set BuildingCount=" & GetQuote(BuildingCount) &
                ",FloorCount=" & GetQuote(FloorCount) &
                ",FlatCount=" & GetQuote(FlatCount) &
                ",ShopCount=" & GetQuote(ShopCount) &
                " Where Id=" & piId &
                " And ProposalId=" & ProposalId
            UpdateData(lsSql)
        Catch ex As Exception
            ErrorLog(Today, "Message", "vOldProposalBuildingDetails", "Update", ex.Message)
        Finally
            lsSql = Nothing
        End Try
    End Function
End Class
