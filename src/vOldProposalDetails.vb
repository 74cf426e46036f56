' Reads and writes old proposal records in OldProposalDetails, and searches them together with
' template proposals linked to messages. Properties are filled by the caller, then
' SaveOldProposalDetails inserts a row and returns its key, or Update rewrites the row with a
' given Id. GetSearchResult returns one DataSet combining both sources. GetOldSanctionData joins
' each proposal with its building detail rows for reporting, using ToIdList to turn a
' comma-separated village list into numbers. Update and GetOldSanctionData log failures with
' ErrorLog and return Nothing instead of throwing.
Imports System.Text
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions

Public Class vOldProposalDetails
    Private miId As Integer
    Private miProposalId As Integer
    Private miVillegeId As Integer
    Private msVillageName As String
    Private msSurveyNo As String
    Private msCtsSurveyNo As String
    Private msDeveloper As String
    Private msArchitectName As String
    Private mdPlotArea As Double
    Private mdRoadArea As Double
    Private mdTDRArea As Double
    Private mdTotalArea As Double
    Private mdNetPlotArea As Double
    Private msMainCC As String
    Private msLastCC As String
    Private msPartOrFullCC As String
    Private mdApprovedOn As DateTime
    Private msRemark As String
    Private msCaseTrack As String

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

    Public Property VillegeId() As Integer
        Get
            Return miVillegeId
        End Get
        Set(ByVal Value As Integer)
            miVillegeId = Value
        End Set
    End Property

    Public Property VillageName() As String
        Get
            Return msVillageName
        End Get
        Set(ByVal Value As String)
            msVillageName = Value
        End Set
    End Property

    Public Property SurveyNo() As String
        Get
            Return msSurveyNo
        End Get
        Set(ByVal Value As String)
            msSurveyNo = Value
        End Set
    End Property

    Public Property CtsSurveyNo() As String
        Get
            Return msCtsSurveyNo
        End Get
        Set(ByVal Value As String)
            msCtsSurveyNo = Value
        End Set
    End Property

    Public Property Developer() As String
        Get

            Return msDeveloper
        End Get
        Set(ByVal Value As String)
            msDeveloper = Value
        End Set
    End Property

    Public Property ArchitectName() As String
        Get
            Return msArchitectName
        End Get
        Set(ByVal Value As String)
            msArchitectName = Value
        End Set
    End Property

    Public Property PlotArea() As Double
        Get
            Return mdPlotArea
        End Get
        Set(ByVal Value As Double)
            mdPlotArea = Value
        End Set
    End Property
    Public Property RoadArea() As Double
        Get
            Return mdRoadArea
        End Get
        Set(ByVal Value As Double)
            mdRoadArea = Value
        End Set
    End Property
    Public Property TDRArea() As Double
        Get
            Return mdTDRArea
        End Get
        Set(ByVal Value As Double)
            mdTDRArea = Value
        End Set
    End Property
    Public Property TotalArea() As Double
        Get
            Return mdTotalArea
        End Get
        Set(ByVal Value As Double)
            mdTotalArea = Value
        End Set
    End Property

    Public Property NetPlotArea() As Double
        Get
            Return mdNetPlotArea
        End Get
        Set(ByVal Value As Double)
            mdNetPlotArea = Value
        End Set
    End Property

    Public Property MainCC() As String
        Get
            Return msMainCC
        End Get
        Set(ByVal Value As String)
            msMainCC = Value
        End Set
    End Property

    Public Property LastCC() As String
        Get
            Return msLastCC
        End Get
        Set(ByVal Value As String)
            msLastCC = Value
        End Set
    End Property
    Public Property PartOrFullCC() As String
        Get
            Return msPartOrFullCC
        End Get
        Set(ByVal Value As String)
            msPartOrFullCC = Value
        End Set
    End Property
    Public Property ApprovedOn() As DateTime
        Get
            Return mdApprovedOn
        End Get
        Set(ByVal Value As DateTime)
            mdApprovedOn = Value
        End Set
    End Property

    Public Property Remark() As String
        Get
            Return msRemark
        End Get
        Set(ByVal Value As String)
            msRemark = Value
        End Set
    End Property
    Public Property CaseTrack() As String
        Get
            Return msCaseTrack
        End Get
        Set(ByVal Value As String)
            msCaseTrack = Value
        End Set
    End Property

    ''' <summary>
    ''' ProposalId is not part of this insert. The key returned by AddData is not stored in Id; it
    ''' is returned, truncated to an Integer by Int, for the caller to keep. The area values go
    ''' through GetQuote here, while Update writes them unquoted.
    ''' </summary>
    Public Function SaveOldProposalDetails() As Integer
        Dim lsSQL As String
        lsSQL = ""

        lsSQL = lsSQL & "INSERT INTO OldProposalDetails(" & _
          "VillegeId,VillageName,SurveyNo,CtsSurveyNo,Developer,ArchitectName,PlotArea, RoadArea, TDRArea, TotalArea ,NetPlotArea, MainCC, LastCC, PartOrFullCC, ApprovedOn, Remark ,CaseTrack " & _
          ") VALUES(" & _
          VillegeId & ", " & _
          GetQuote(VillageName) & ", " & _
          GetQuote(SurveyNo) & ", " & _
          GetQuote(CtsSurveyNo) & ", " & _
          GetQuote(Developer) & ", " & _
          GetQuote(ArchitectName) & ", " & _
          GetQuote(PlotArea) & ", " & _
          GetQuote(RoadArea) & ", " & _
          GetQuote(TDRArea) & ", " & _
          GetQuote(TotalArea) & ", " & _
          GetQuote(NetPlotArea) & ", " & _
          GetQuote(MainCC) & ", " & _
          GetQuote(LastCC) & ", " & _
          GetQuote(PartOrFullCC) & ", " & _
          GetQuote(ApprovedOn) & ", " & _
          GetQuote(Remark) & ", " & _
          GetQuote(CaseTrack) & _
          ")"
        SaveOldProposalDetails = Int(AddData(lsSQL, "OldProposalDetails"))
    End Function
    ''' <summary>
    ''' Combines two SELECTs with UNION ALL: one over OldProposalDetails and one over template
    ''' proposals joined to their messages and locations. Both must produce the same number of
    ''' columns in the same order, which is why each side fills placeholders such as '' CaseTrack, 0
    ''' MsgId or '' Remark. Result column names come from the first SELECT. Each non-blank filter is
    ''' applied to both halves; blank strings and a village id of 0 or less add no condition. The
    ''' string arguments must not be Nothing, because Trim is called on each of them.
    ''' </summary>
    Public Shared Function GetSearchResult(Optional ByVal psCtsSurveyNo As String = "", Optional ByVal psSurveyNo As String = "", Optional ByVal psArchitectName As String = "", Optional ByVal psDeveloper As String = "", Optional ByVal psVillageName As String = "", Optional ByVal piVillegeId As Integer = 0) As DataSet
        Dim loSQL As New StringBuilder
        loSQL.Append("SELECT Id as ProposalID,VillegeId, VillageName,SurveyNo,CtsSurveyNo,Developer,").
                        Append("ArchitectName,PlotArea,'' as CaseTrack,0 as MsgId,'' as BCPNO, '' as TempNo,").
                        Append("ApprovedOn, Remark FROM OldProposalDetails ").
                        Append("WHERE(1 = 1 )")
        ' Matching ignores case because both sides are upper-cased, and single quotes are doubled.
        ' Survey numbers and village names match as prefixes, while architect and developer names
        ' match anywhere. For example, psSurveyNo " 12a " adds "AND UPPER(SurveyNo) Like '12A%' ".
        If psCtsSurveyNo.Trim <> "" Then
            loSQL.Append("AND UPPER(CtsSurveyNo) Like '" & psCtsSurveyNo.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If
        If psSurveyNo.Trim <> "" Then
            loSQL.Append("AND UPPER(SurveyNo) Like '" & psSurveyNo.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If
        If psArchitectName.Trim <> "" Then
            loSQL.Append("AND UPPER(ArchitectName) Like  '%" & psArchitectName.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If
        If psDeveloper.Trim <> "" Then
            loSQL.Append("AND UPPER(Developer) Like '%" & psDeveloper.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If

        If psVillageName.Trim <> "" Then
            loSQL.Append("AND UPPER(VillageName) Like '" & psVillageName.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If
        If piVillegeId > 0 Then
            loSQL.Append("AND VillegeId IN (" & piVillegeId & ") ")
        End If
        ' Everything after this point builds the second SELECT. Its filters mirror the ones above,
        ' using the template proposal and location columns.
        loSQL.Append(" UNION ALL ")
        loSQL.Append("SELECT DISTINCT  isNull(PROP.ProposalID,0) as ProposalID, PROP.AreaCode as VillageId,").
                        Append("RL.LOCATIONNAME as VillageName,isNull(PlotNo,'') as SurveyNo ").
                        Append(",isNull(CTSNo,'') as CtsSurveyNo,PROP.ApplicantName as Devaloper,").
                        Append("PROP.ArchitectTypeName as ArchitectName,isNull(PROP.PlotArea,0) as PlotArea,").
                        Append("PROP.CaseTrack, Msg.MsgId,PROP.BCPNO,PROP.TempNo,'1/1/1900' as ApprovedOn,'' as Remark ").
                        Append("FROM MESSAGE MSG ").
                        Append("INNER JOIN ELLANO_TemplateProposals PROP ON Msg.MsgID = PROP.DocId ").
                        Append("INNER JOIN RECORD$LOCATION RL ON RL.LOCATIONID = PROP.AREACODE ").
                        Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 ")

        If psCtsSurveyNo.Trim <> "" Then
            loSQL.Append("AND UPPER(PROP.CTSNO) Like '" & psCtsSurveyNo.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If
        If psSurveyNo.Trim <> "" Then
            loSQL.Append("AND UPPER(PROP.PlotNo) Like '" & psSurveyNo.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If
        If psArchitectName.Trim <> "" Then
            loSQL.Append("AND UPPER(PROP.ArchitectTypeName) Like '%" & psArchitectName.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If
        If psDeveloper.Trim <> "" Then
            loSQL.Append("AND UPPER(PROP.ApplicantName) Like '%" & psDeveloper.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If
        If psVillageName.Trim <> "" Then
            loSQL.Append("AND UPPER(RL.LOCATIONNAME) Like '" & psVillageName.Trim.ToUpper.Replace("'", "''") & "%' ")
        End If

        If piVillegeId > 0 Then
            loSQL.Append("AND PROP.AreaCode IN (" & piVillegeId & ")")
        End If
        ' Convert.ToString on the StringBuilder yields the built SQL text.
        GetSearchResult = GetData(Convert.ToString(loSQL))
    End Function
    ''' <summary>
    ''' Writes every column, including the numeric ones unquoted, to the row whose Id is piId;
    ''' ProposalId is not changed. Errors are logged with ErrorLog and not thrown.
    ''' </summary>
    Public Function Update(ByVal piId As Integer)
        Dim lsSql As String
        Try
            lsSql = " Update  OldProposalDetails Set VillegeId=" & VillegeId &
                    ",VillageName=" & GetQuote(VillageName) &
                    ",SurveyNo=" & GetQuote(SurveyNo) &
                    ",CtsSurveyNo=" & GetQuote(CtsSurveyNo) &
                    ",Developer=" & GetQuote(Developer) &
                    ",ArchitectName=" & GetQuote(ArchitectName) &
                    ",PlotArea=" & PlotArea &
                    ",RoadArea=" & RoadArea &
                    ",TDRArea=" & TDRArea &
                    ",TotalArea=" & TotalArea &
                    ",NetPlotArea=" & NetPlotArea &
                    ",MainCC=" & GetQuote(MainCC) &
                    ",LastCC=" & GetQuote(LastCC) &
                    ",PartOrFullCC=" & GetQuote(PartOrFullCC) &
                    ",ApprovedOn=" & GetQuote(ApprovedOn) &
                    ",Remark=" & GetQuote(Remark) &
                    ",CaseTrack=" & GetQuote(CaseTrack) &
                    " Where Id=" & piId
            UpdateData(lsSql)
        Catch ex As Exception
            ErrorLog(Today, "Message", "vOldProposalDetails", "Update", ex.Message)
        Finally
            lsSql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The inner join returns one row per building detail row, so a proposal with no building
    ''' details does not appear. Each filter is optional: village ids only when the string is
    ''' non-blank, each plot-area bound only when above 0, and the year only when not -1. For
    ''' example, ("3, 7", -1, 100, 0) adds " And VillegeId IN (3,7) And PlotArea &gt;=100".
    ''' </summary>
    Public Function GetOldSanctionData(Optional ByVal psVillageId As String = "", Optional ByVal piYear As Integer = -1, Optional ByVal mdPlotAreaFrom As Double = 0, Optional ByVal mdPlotAreaTo As Double = 0) As DataSet
        Dim lsSql As String
        Try
            lsSql = "Select OP.Id, VillegeId, VillageName, SurveyNo, CtsSurveyNo, Developer, ArchitectName, PlotArea,RoadArea,TDRArea,TotalArea,NetPlotArea, MainCC, LastCC,PartOrFullCC,Remark, BuildingCount,FloorCount,FlatCount,ShopCount, ApprovedOn as SanctionDate, YEAR(ApprovedOn) as Year From OldProposalDetails OP Inner Join OldProposalBuildingDetails OB On OP.Id=OB.ProposalId Where 1=1 "
            If Trim(psVillageId) <> "" Then
                ' The ids go through ToIdList, so only parsed numbers reach the IN list.
                lsSql = lsSql & " And VillegeId IN (" & ToIdList(psVillageId) & ")"
            End If
            If mdPlotAreaFrom > 0 Then
                lsSql = lsSql & " And PlotArea >=" & mdPlotAreaFrom
            End If
            If mdPlotAreaTo > 0 Then
                lsSql = lsSql & " And PlotArea <=" & mdPlotAreaTo
            End If
            If piYear <> -1 Then
                lsSql = lsSql & " And YEAR(ApprovedOn)= " & piYear
            End If
            lsSql = lsSql & "  Order By OP.Id "
            GetOldSanctionData = GetData(lsSql)
        Catch ex As Exception
            ' On any failure, including an id that ToIdList cannot parse, the error is logged and
            ' the function returns Nothing.
            ErrorLog(Today, "RALNETEC.BPAMS.FormTemplates", "Reports", "GetOldSanctionData", ex.Message)
        Finally
            lsSql = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Splits on commas, trims each part, parses it as a Long with the invariant culture, and joins
    ''' the results with commas. For example, "3, 7" becomes "3,7". An empty or non-numeric part, as
    ''' in "3,,7", makes Long.Parse throw.
    ''' </summary>
    Private Shared Function ToIdList(ByVal psIds As String) As String
        Dim loIds As New System.Collections.Generic.List(Of String)
        For Each lsPart As String In psIds.Split(","c)
            loIds.Add(Long.Parse(lsPart.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", loIds.ToArray())
    End Function
End Class
