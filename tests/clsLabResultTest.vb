''' <summary>
''' The jobs of clsLabResult against the database tcma (schema.sql's lab tests)
''' </summary>
Public Class clsLabResultTest
    ''' <summary>
    ''' A patient id of its own for each test
    ''' </summary>
    Private Function sNewPat() As String
        ' A GUID formatted with "N" is 32 hex digits. The first 20 give each test a patient of its
        ' own, so rows saved by other tests or earlier runs don't change the counts asserted here.
        Return Guid.NewGuid.ToString("N").Substring(0, 20)
    End Function

    ''' <summary>
    ''' Save results of a consultation as a screen does: pairs of English lab test name and value
    ''' </summary>
    Private Sub seed(ByVal psPat As String, ByVal psConsult As String, ByVal ParamArray psPairs() As String)
        ' A separate instance keeps the seeded tables apart from those of the caller's own
        ' clsLabResult.
        Dim lr As New clsLabResult("en", 0)
        Dim dtLab As DataTable = lr.dtLabResult()
        lr.fetchPatLabResult(psPat, psConsult)
        ' psPairs is read two at a time, with the name at i and the value at i + 1. An odd count
        ' leaves the last name without a value, so psPairs(i + 1) throws.
        For i As Integer = 0 To psPairs.Length - 1 Step 2
            Dim dr As DataRow = lr.dtPatLabResult.NewRow
            dr("labResult_id") = dtLab.Select("labResult_name_en = '" & psPairs(i) & "'")(0)("labResult_id")
            dr("patLabResult_val") = psPairs(i + 1)
            lr.dtPatLabResult.Rows.Add(dr)
        Next
        ' Group G1 and staff1 go with every seeded row, so bSaveLabResult_UpdatesModifiedRows can
        ' see pat_grp change to G2.
        Assert.True(lr.bSaveLabResult(psPat, psConsult, "G1", "staff1", New DLL_Connection.clsDB))
    End Sub

    ''' <summary>
    ''' Run a fetch while the database can't be reached
    ''' </summary>
    Private Sub fetchDBDown(ByVal pFetch As Action)
        Dim sDB As String = Environment.GetEnvironmentVariable("TCMA_DB")
        ' Nothing listens on port 1, so every connection inside pFetch fails. The old setting is
        ' put back afterwards so that later tests reach the database.
        Environment.SetEnvironmentVariable("TCMA_DB", "Host=localhost;Port=1;Username=tcma")
        pFetch()
        Environment.SetEnvironmentVariable("TCMA_DB", sDB)
    End Sub

    <Fact> Sub dtLabResult_LoadsReferenceTable()
        Dim dt As DataTable = New clsLabResult("en", 0).dtLabResult()
        Assert.Equal("3.5", dt.Select("labResult_name_en = 'Potassium'")(0)("labResult_other_low_val").ToString)
    End Sub

    <Fact> Sub fetchPatLabResult_FetchesConsultResults()
        Dim sPat As String = sNewPat()
        seed(sPat, "C1", "Potassium", "4.2", "Albumin", "3.9")
        Dim lr As New clsLabResult("en", 0)
        Assert.False(lr.bCreatePatLabResult)
        lr.fetchPatLabResult(sPat, "C1")
        Assert.True(lr.bCreatePatLabResult)
        Assert.Equal("Potassium", lr.dtPatLabResult.Rows(0)("labResult_name_en"))
        Assert.Equal("3.9", lr.dtPatLabResult.Rows(1)("patLabResult_val"))
        Dim dt As New DataTable
        lr.dtPatLabResult = dt
        Assert.Same(dt, lr.dtPatLabResult)
        fetchDBDown(Sub() lr.fetchPatLabResult(sNewPat(), "C1"))
        Assert.False(lr.bCreatePatLabResult)
    End Sub

    <Fact> Sub fetchViewLabResult_KeepsEditedResults()
        Dim sPat As String = sNewPat()
        seed(sPat, "C1", "Potassium", "4.2")
        seed(sPat, "C2", "Albumin", "3.9", "Glucose", "6")
        Dim lr As New clsLabResult("en", 0)
        lr.fetchPatLabResult(sPat, "C2")
        lr.fetchViewLabResult(sPat, "C1")
        Assert.Equal("4.2", lr.dtViewLabResult.Rows(0)("patLabResult_val"))
        Assert.Equal(2, lr.dtPatLabResult.Rows.Count)
        fetchDBDown(Sub() lr.fetchViewLabResult(sNewPat(), "C1"))
        ' After a failed view fetch, the test expects reading dtViewLabResult to throw
        ' NullReferenceException rather than return an empty table.
        Assert.Throws(Of NullReferenceException)(Function() lr.dtViewLabResult)
    End Sub

    <Fact> Sub fetchLabRecord_ListsConsultDates()
        Dim sPat As String = sNewPat()
        seed(sPat, "C1", "Potassium", "4.2", "Albumin", "3.9")
        seed(sPat, "C2", "Glucose", "6")
        Dim lsb As New ListBox With {.BindingContext = New BindingContext}
        Dim lr As New clsLabResult("en", 0)
        lr.fetchLabRecord(sPat, lsb)
        ' C1 has two results and C2 has one, yet two items are expected: one per consultation, not
        ' one per result.
        Assert.Equal(2, lsb.Items.Count)
        ' The item text is expected to equal Today.ToString, so the stored consultation date reads
        ' back as today with no time of day.
        Assert.Equal(Today.ToString, lsb.GetItemText(lsb.Items(0)))
        ' SelectedValue holds the patient id, so the list's value member is reg_id and its display
        ' member is the date.
        Assert.Equal(sPat, lsb.SelectedValue)
    End Sub

    <Fact> Sub bLabRecord_TellsWhetherRecorded()
        Dim sPat As String = sNewPat()
        Dim lr As New clsLabResult("en", 0)
        Assert.False(lr.bLabRecord(sPat))
        seed(sPat, "C1", "Potassium", "4.2")
        Assert.True(lr.bLabRecord(sPat))
    End Sub

    ''' <summary>
    ''' Worked cases: Potassium 5.0 gives 1 while 5.1 gives 0. Haemoglobin 16.5 gives 1 for 男, and
    ''' 15.5 gives 0 for 女. "HGB" with pbIndex True matches by index name. Text such as "abc" and an
    ''' unknown name both give 0, while Remarks and HBsAb 2 give -1.
    ''' </summary>
    <Theory>
    <InlineData("Haemoglobin", "16.5", "Adult", "男", False, 1)>
    <InlineData("HGB", "16.5", "Adult", "男", True, 1)>
    <InlineData("Haemoglobin", "15.5", "Adult", "女", False, 0)>
    <InlineData("Haemoglobin", "20", "Neonate", "男", False, 1)>
    <InlineData("Haemoglobin", "11.5", "Child", "男", False, 1)>
    <InlineData("Albumin", "3.4", "Adult", "男", False, 0)>
    <InlineData("Glucose", "7.9", "Adult", "男", False, 0)>
    <InlineData("Potassium", "5.0", "Adult", "男", False, 1)>
    <InlineData("Potassium", "5.1", "Adult", "男", False, 0)>
    <InlineData("Nothing", "4", "Adult", "男", False, 0)>
    <InlineData("Potassium", "abc", "Adult", "男", False, 0)>
    <InlineData("Remarks", "4", "Adult", "男", False, -1)>
    <InlineData("Protein", "0", "Adult", "男", False, 1)>
    <InlineData("Protein", "1", "Adult", "男", False, 0)>
    <InlineData("HBsAb", "1", "Adult", "男", False, 1)>
    <InlineData("HBsAb", "0", "Adult", "男", False, 0)>
    <InlineData("HBsAb", "2", "Adult", "男", False, -1)>
    Sub bFulfilLabResult_JudgesAgainstRange(ByVal psName As String, ByVal psVal As String, ByVal psAgeGrp As String, ByVal psSex As String _
                                            , ByVal pbIndex As Boolean, ByVal piExpect As Integer)
        Dim lr As New clsLabResult("en", 0)
        ' A row is matched by English name or index name. When nothing matches, as with "Nothing",
        ' the type falls back to "Blood".
        Dim dr As DataRow() = lr.dtLabResult().Select("labResult_name_en = '" & psName & "' OR labResult_index_en = '" & psName & "'")
        Dim sType As String = If(dr.Length > 0, dr(0)("labResult_type_en").ToString, "Blood")
        Assert.Equal(piExpect, lr.bFulfilLabResult(sType, psName, psVal, Nothing, psAgeGrp, psSex, pbIndex))
    End Sub

    <Fact> Sub bSaveLabResult_UpdatesModifiedRows()
        Dim sPat As String = sNewPat()
        seed(sPat, "C1", "Potassium", "4.2")
        Dim lr As New clsLabResult("en", 0)
        lr.fetchPatLabResult(sPat, "C1")
        lr.dtPatLabResult.Rows(0)("patLabResult_val") = "5.5"
        Assert.True(lr.bSaveLabResult(sPat, "C1", "G2", "staff2", New DLL_Connection.clsDB))
        lr.fetchPatLabResult(sPat, "C1")
        Assert.Equal(1, lr.dtPatLabResult.Rows.Count)
        Assert.Equal("5.5 G2", lr.dtPatLabResult.Rows(0)("patLabResult_val") & " " & lr.dtPatLabResult.Rows(0)("pat_grp"))
        ' After the refetch nothing is pending, and a save with no connector is still expected to
        ' return True.
        Assert.True(lr.bSaveLabResult(sPat, "C1", "G2", "staff2", Nothing))
    End Sub

    <Fact> Sub dispose_ReleasesTables()
        Dim lr As New clsLabResult("en", 0)
        lr.dtLabResult()
        lr.fetchPatLabResult(sNewPat(), "C1")
        lr.dispose()
        Assert.False(lr.bCreatePatLabResult)
        ' After dispose, Potassium 4 is expected to give 0, and bCreatePatLabResult to read false
        ' again.
        Assert.Equal(0, lr.bFulfilLabResult("Blood", "Potassium", "4", Nothing, "Adult", "男"))
    End Sub

    <Fact> Sub errLog_LogsFailedSave()
        Dim sLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "errLog.txt")
        Dim lr As New clsLabResult("en", 0)
        lr.fetchPatLabResult(sNewPat(), "C1")
        ' A blank row with no connector is expected to make the save fail and append to
        ' errLog.txt.
        lr.dtPatLabResult.Rows.Add(lr.dtPatLabResult.NewRow)
        ' The log length is taken before the save because the file may already hold entries from
        ' earlier runs. A missing file counts as 0.
        Dim iLen As Long = If(IO.File.Exists(sLog), New IO.FileInfo(sLog).Length, 0)
        Assert.False(lr.bSaveLabResult("P1", "C1", "G1", "staff1", Nothing))
        Assert.True(New IO.FileInfo(sLog).Length > iLen)
    End Sub
End Class
