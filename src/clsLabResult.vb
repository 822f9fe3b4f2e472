Imports System.Windows.Forms

Public Class clsLabResult
    Dim EL As New DLL_Error_Log.clsErrorLog
    Dim clsOther As New DLL_Others.clsOther
    Dim clsSQL As New DLL_SQL.clsSQL
    Dim dbLabResult As DLL_Connection.clsDB
    Dim dbPatLabResult As DLL_Connection.clsDB
    Dim dbViewLabResult As DLL_Connection.clsDB
    Dim msLang As String = "tc"
    Dim miGuard As String = 0

    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <param name="psLang">Language</param>
    ''' <param name="piGuard">Guard control</param>
    ''' <remarks></remarks>
    Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
    End Sub

    ''' <summary>
    ''' Check Patient LaB Result Data
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property dtPatLabResult() As DataTable
        Get
            ' This throws if fetchPatLabResult has not created the instance. bCreatePatLabResult
            ' checks for that.
            Return dbPatLabResult.DataTable()
        End Get
        Set(ByVal Value As DataTable)
            dbPatLabResult.DataTable = Value
        End Set
    End Property

    ''' <summary>
    ''' Check view Lab Result 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property dtViewLabResult() As DataTable
        Get
            Return dbViewLabResult.DataTable()
        End Get
        Set(ByVal Value As DataTable)
            dbViewLabResult.DataTable = Value
        End Set
    End Property

    ''' <summary>
    ''' Release parameters
    ''' </summary>
    ''' <remarks>Note!! Must register in form dispose.  On [Module@dispose]</remarks>
    Public Sub dispose()
        ' dbViewLabResult is not released here.
        dbLabResult = Nothing
        dbPatLabResult = Nothing
    End Sub

    ''' <summary>
    ''' Check weather the instance of dbPatLabResult initialize
    ''' </summary>
    ''' <returns>Return 1 if instance initialize</returns>
    ''' <remarks></remarks>
    Public Function bCreatePatLabResult() As Boolean
        Return Not dbPatLabResult Is Nothing
    End Function

#Region " fetch data "
    ''' <summary>
    ''' Fetch Lab Result class data
    ''' </summary>
    ''' <returns>Data table</returns>
    ''' <remarks></remarks>
    Public Function dtLabResult() As DataTable
        Try
            dbLabResult = New DLL_Connection.clsDB(clsSQL.fetchLabResult)
            Return dbLabResult.DataTable
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetch consultId associated patient lab result data
    ''' </summary>
    ''' <param name="psPatID">Patient id</param>
    ''' <param name="psConsultID">consult id</param>
    ''' <remarks></remarks>
    Public Sub fetchPatLabResult(ByVal psPatID As String, ByVal psConsultID As String)
        Try

            ' If the query throws, dbPatLabResult is released, so bCreatePatLabResult gives False
            ' and no earlier patient's rows are kept.
            dbPatLabResult = New DLL_Connection.clsDB(clsSQL.fetchPatLabResult(psPatID, psConsultID))
        Catch ex As Exception
            EL.errLog(ex, "")
            dbPatLabResult = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fetch consultId associated patient lab result data
    ''' </summary>
    ''' <param name="psPatID">Patient id</param>
    ''' <param name="psConsultID">consult id</param>
    ''' <remarks></remarks>
    Public Sub fetchViewLabResult(ByVal psPatID As String, ByVal psConsultID As String)
        Try
            ' Uses the same query as fetchPatLabResult but keeps its own instance, so viewing a
            ' past visit leaves the rows being edited untouched.
            dbViewLabResult = New DLL_Connection.clsDB(clsSQL.fetchPatLabResult(psPatID, psConsultID))
        Catch ex As Exception
            EL.errLog(ex, "")
            dbViewLabResult = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fetch Patient past lab record instance within all consultId
    ''' </summary>
    ''' <param name="psPatID">Path id</param>
    ''' <param name="plsb">Listbox</param>
    ''' <remarks></remarks>
    Public Sub fetchLabRecord(ByVal psPatID As String, ByVal plsb As ListBox)
        Try
            Dim dbRecord As New DLL_Connection.clsDB(clsSQL.fetchPatLabResultDate(psPatID))

            ' The source is cleared before the members are set, so the members are not checked
            ' against the old source. The new source is bound last.
            plsb.DataSource = Nothing
            plsb.DisplayMember = "consult_dt"
            plsb.ValueMember = "reg_id"
            plsb.DataSource = dbRecord.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
            plsb.DataSource = Nothing
        End Try
    End Sub
#End Region

#Region " Others "
    ''' <summary>
    ''' Check Patient is weather have lab record
    ''' </summary>
    ''' <param name="psPatID">Patient check</param>
    ''' <returns>Return 1 if lab record already existed</returns>
    ''' <remarks></remarks>
    Public Function bLabRecord(ByVal psPatID As String) As Boolean
        Try
            Dim dbRecord As New DLL_Connection.clsDB(clsSQL.fetchPatLabResultDate(psPatID))

            ' If the query throws, the function ends without a Return, so it gives False.
            If dbRecord.DataView.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Function

    '''<summary>
    ''' Find Lab Range and result compare with range
    ''' </summary>
    ''' <param name="psType">Lab result type</param>
    ''' <param name="psName">Name of labrorotry test name or Index name</param>
    ''' <param name="psVal">Result</param>
    ''' <param name="pb">Picturebox</param>
    ''' <param name="psPatAgeGrp">Age group</param>
    ''' <param name="psPatSex">Patient's Sex</param>
    ''' <param name="pbIndex">Control use index name or not</param>
    ''' <returns>Return 1 if normal ; return 0 if abnormal ; return -1 if no need to compare with range</returns>
    ''' <remarks></remarks>
    Public Function bFulfilLabResult(ByVal psType As String, ByVal psName As String, ByVal psVal As String _
                                    , ByVal pb As Windows.Forms.PictureBox _
                                    , ByVal psPatAgeGrp As String, ByVal psPatSex As String _
                                    , Optional ByVal pbIndex As Boolean = False) As Integer
        Dim drLab() As DataRow = Nothing
        Dim sLowVal As String = ""
        Dim sHighVal As String = ""
        Try
            '3 key value types to choose data row from the labResult data table
            drLab = dbLabResult.DataTable.Select("labResult_type_" + msLang + " = '" + Replace(psType, "'", "''") _
                                                 + "' AND " & IIf(Not pbIndex, "labResult_name_" + msLang, "labResult_index_" + msLang) _
                                                 & " = '" & Replace(psName, "'", "''") & "'")

            If drLab.Length > 0 Then
                Select Case psPatAgeGrp
                    Case "Adult"
                        Select Case psPatSex
                            Case "男"
                                sLowVal = drLab(0).Item("labResult_adult_m_low_val").ToString.Trim
                                sHighVal = drLab(0).Item("labResult_adult_m_high_val").ToString.Trim
                            Case "女"
                                sLowVal = drLab(0).Item("labResult_adult_f_low_val").ToString.Trim
                                sHighVal = drLab(0).Item("labResult_adult_f_high_val").ToString.Trim
                        End Select
                    Case "Child"
                        sLowVal = drLab(0).Item("labResult_child_low_val").ToString.Trim
                        sHighVal = drLab(0).Item("labResult_child_high_val").ToString.Trim
                    Case "Neonate"
                        sLowVal = drLab(0).Item("labResult_neonate_low_val").ToString.Trim
                        sHighVal = drLab(0).Item("labResult_neonate_high_val").ToString.Trim
                End Select

                '按其他年齡組獲取範圍值
                If sLowVal = "" And sHighVal = "" Then
                    sLowVal = drLab(0).Item("labResult_other_low_val").ToString.Trim
                    sHighVal = drLab(0).Item("labResult_other_high_val").ToString.Trim
                End If

                '獲取True or False 值
                If sLowVal = "" And sHighVal = "" AndAlso drLab(0).Item("labResult_TF").ToString.Trim <> "" Then
                    If psVal = 1 Or psVal = 0 Then
                        ' The flag is taken only when both range values are empty and labResult_TF
                        ' is filled. A psVal other than 1 or 0 gives -1. A non-numeric psVal
                        ' throws here and the catch returns 0.
                        Return IIf(CType(drLab(0).Item("labResult_TF"), Boolean) = CType(psVal, Boolean), 1, 0)
                    Else
                        Return -1
                    End If
                ElseIf sLowVal = "" And sHighVal = "" Then
                    Return -1
                Else
                    '進行數值範圍之判斷
                    If sLowVal <> "" And sHighVal = "" Then
                        ' With only a low bound, the value just has to reach it. For example, low
                        ' 3.5 with a value of 4 gives 1.
                        Return IIf(CDbl(psVal) >= CDbl(sLowVal), 1, 0)
                    ElseIf sLowVal = "" And sHighVal <> "" Then
                        Return IIf(CDbl(psVal) <= CDbl(sHighVal), 1, 0)
                    Else
                        ' Both bounds are inclusive. For example, with low 3.5 and high 5.0, a
                        ' value of 5.0 gives 1 and 5.1 gives 0.
                        Return IIf(CDbl(psVal) >= CDbl(sLowVal) And CDbl(psVal) <= CDbl(sHighVal), 1, 0)
                    End If
                End If
            Else
                ' No matching reference row counts as abnormal (0), not as "no need to compare"
                ' (-1).
                Return 0
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return 0
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Save lab result data table
    ''' </summary>
    ''' <param name="psRegID">Patient ID</param>
    ''' <param name="psConsultID">Consult ID</param>
    ''' <param name="psPatGrp">Patient group</param>
    ''' <param name="psStaff">Staff</param>
    ''' <param name="pDbSave">Database connector</param>
    ''' <returns>Return 1 if no error occurs</returns>
    ''' <remarks></remarks>
    Public Function bSaveLabResult(ByVal psRegID As String, ByVal psConsultID As String, ByVal psPatGrp As String, ByVal psStaff As String, _
                             ByVal pDbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' GetChanges gives Nothing when nothing changed. The empty table makes the loop run
            ' zero times and the method return True. IIf evaluates both arguments, so GetChanges
            ' runs twice.
            Dim dtChange As Object = IIf(dbPatLabResult.DataTable.GetChanges() Is Nothing, New DataTable, dbPatLabResult.DataTable.GetChanges())

            'Find the rows have bee changed
            For i As Integer = 0 To dtChange.Rows.Count - 1
                Select Case dtChange.Rows(i).RowState
                    Case DataRowState.Added
                        '-For insertion
                        If Not pDbSave.bExNonQuery(clsSQL.insertPatLabResult(dtChange.Rows(i), psRegID, psConsultID, psPatGrp, psStaff), True, "", "tcma") Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        End If

                    Case DataRowState.Modified
                        If Not pDbSave.bExNonQuery(clsSQL.updatePatLabResult(dtChange.Rows(i), psPatGrp, psStaff), True, "", "tcma") Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        End If
                    Case Else
                End Select
            Next
            dtChange = Nothing

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

End Class
