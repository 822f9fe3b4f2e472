''' <summary>
''' SQL statements of the lab results (tables in schema.sql), as commands with parameters
''' </summary>
Public Class clsSQL
    ''' <summary>
    ''' Every lab test with its reference ranges
    ''' </summary>
    Public Function fetchLabResult() As NpgsqlCommand
        Return New NpgsqlCommand("SELECT * FROM labResult ORDER BY labResult_id")
    End Function

    ''' <summary>
    ''' Patient's lab results of one consultation, with the reference columns of each lab test
    ''' </summary>
    ''' <param name="psPatID">Patient id</param>
    ''' <param name="psConsultID">Consult id</param>
    Public Function fetchPatLabResult(ByVal psPatID As String, ByVal psConsultID As String) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand("SELECT * FROM patLabResult JOIN labResult USING (labResult_id)" _
                                     & " WHERE reg_id = @reg_id AND consult_id = @consult_id ORDER BY patLabResult_id")
        cmd.Parameters.AddWithValue("reg_id", psPatID)
        cmd.Parameters.AddWithValue("consult_id", psConsultID)
        Return cmd
    End Function

    ''' <summary>
    ''' Patient's past consultations with lab results, newest first
    ''' </summary>
    ''' <param name="psPatID">Patient id</param>
    Public Function fetchPatLabResultDate(ByVal psPatID As String) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand("SELECT reg_id, consult_id, MIN(consult_dt) AS consult_dt FROM patLabResult" _
                                     & " WHERE reg_id = @reg_id GROUP BY reg_id, consult_id ORDER BY consult_dt DESC, consult_id DESC")
        cmd.Parameters.AddWithValue("reg_id", psPatID)
        Return cmd
    End Function

    ''' <summary>
    ''' Insert a lab result row (its labResult_id and patLabResult_val)
    ''' </summary>
    ''' <param name="pdr">Added row</param>
    ''' <param name="psRegID">Patient id</param>
    ''' <param name="psConsultID">Consult id</param>
    ''' <param name="psPatGrp">Patient group</param>
    ''' <param name="psStaff">Staff</param>
    Public Function insertPatLabResult(ByVal pdr As DataRow, ByVal psRegID As String, ByVal psConsultID As String _
                                       , ByVal psPatGrp As String, ByVal psStaff As String) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand("INSERT INTO patLabResult (reg_id, consult_id, labResult_id, patLabResult_val, pat_grp, staff)" _
                                     & " VALUES (@reg_id, @consult_id, @labResult_id, @val, @pat_grp, @staff)")
        cmd.Parameters.AddWithValue("reg_id", psRegID)
        cmd.Parameters.AddWithValue("consult_id", psConsultID)
        cmd.Parameters.AddWithValue("labResult_id", pdr("labResult_id"))
        cmd.Parameters.AddWithValue("val", pdr("patLabResult_val"))
        cmd.Parameters.AddWithValue("pat_grp", psPatGrp)
        cmd.Parameters.AddWithValue("staff", psStaff)
        Return cmd
    End Function

    ''' <summary>
    ''' Update a lab result row's value, group and staff by its patLabResult_id
    ''' </summary>
    ''' <param name="pdr">Modified row</param>
    ''' <param name="psPatGrp">Patient group</param>
    ''' <param name="psStaff">Staff</param>
    Public Function updatePatLabResult(ByVal pdr As DataRow, ByVal psPatGrp As String, ByVal psStaff As String) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand("UPDATE patLabResult SET patLabResult_val = @val, pat_grp = @pat_grp, staff = @staff" _
                                     & " WHERE patLabResult_id = @id")
        cmd.Parameters.AddWithValue("val", pdr("patLabResult_val"))
        cmd.Parameters.AddWithValue("pat_grp", psPatGrp)
        cmd.Parameters.AddWithValue("staff", psStaff)
        cmd.Parameters.AddWithValue("id", pdr("patLabResult_id"))
        Return cmd
    End Function
End Class
