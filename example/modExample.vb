''' <summary>
''' Example caller: saves a consultation's lab results, judges them and lists the patient's lab records
''' </summary>
''' <remarks>Arguments: patient id, consult id, age group, sex, then pairs of English lab test name=value</remarks>
Module modExample
    ''' <summary>
    ''' Each name=value pair is added to the patient table as a new row, saved, and then read back.
    ''' The reference table dtLab is loaded once and only used to turn English test names into
    ''' labResult_id.
    ''' </summary>
    Sub Main(ByVal psArgs() As String)
        Dim sPat As String = psArgs(0)
        Dim sConsult As String = psArgs(1)
        Dim lr As New DLL_Lab_Result.clsLabResult("en", 0)
        Dim dtLab As DataTable = lr.dtLabResult()

        ' This fetch must come first: it loads the consultation's existing rows into
        ' dtPatLabResult, and NewRow below needs that table and its columns.
        lr.fetchPatLabResult(sPat, sConsult)
        For Each sPair As String In psArgs.Skip(4)
            Dim sKV() As String = sPair.Split("="c)
            Dim dr As DataRow = lr.dtPatLabResult.NewRow
            dr("labResult_id") = dtLab.Select("labResult_name_en = '" & sKV(0) & "'")(0)("labResult_id")
            dr("patLabResult_val") = sKV(1)
            lr.dtPatLabResult.Rows.Add(dr)
        Next
        Console.WriteLine("Saved: " & lr.bSaveLabResult(sPat, sConsult, "", "example", New DLL_Connection.clsDB))

        ' The saved rows are fetched again because they carry the labResult_type_en and
        ' labResult_name_en columns that the loop reads. The rows added above never set those
        ' columns.
        lr.fetchPatLabResult(sPat, sConsult)
        For Each dr As DataRow In lr.dtPatLabResult.Rows
            Console.WriteLine(dr("labResult_name_en") & " = " & dr("patLabResult_val") & ": " _
                              & lr.bFulfilLabResult(dr("labResult_type_en"), dr("labResult_name_en"), dr("patLabResult_val").ToString _
                                                    , Nothing, psArgs(2), psArgs(3)))
        Next

        Console.WriteLine("Has lab record: " & lr.bLabRecord(sPat))
        ' A ListBox placed on a Form gets a binding context for the list that fetchLabRecord
        ' fills. The test gets the same effect by setting BindingContext directly.
        Dim frm As New Form
        Dim lsb As New ListBox
        frm.Controls.Add(lsb)
        lr.fetchLabRecord(sPat, lsb)
        For Each oItem As Object In lsb.Items
            Console.WriteLine("Lab record: " & lsb.GetItemText(oItem))
        Next
        lr.dispose()
    End Sub
End Module
