' Maps one ts_rules row, keyed by rule code, subject id and subject type, carrying two optional
' text values. The constructors that take a code load at once, either on the connection given or
' on one that the overload without a connection opens and disposes. save works as an upsert. With
' id 0 it first looks up a row with the same key and updates it if found, otherwise it inserts and
' keeps the new id. delete removes the row by id and resets id, so exist becomes False.
Imports telvetix.mdlTS
Imports ToolKit
Public Class TS_Rule
    Public id As Integer = 0
    Public code As TS_Rules_Codes = TS_Rules_Codes.undefined
    Public subject_id As Integer = 0
    Public subject_type As Integer = 0


    Public value1 As String = Nothing
    Public value2 As String = Nothing

    ''' <summary>
    ''' Enum member name, written to rls_name on every save.
    ''' </summary>
    ReadOnly Property name As String
        Get
            Return code.ToString()
        End Get
    End Property

    Sub New()

    End Sub
    ''' <summary>
    ''' The Boolean returned by load is dropped here, so callers check exist instead.
    ''' </summary>
    Sub New(ByVal code_ As TS_Rules_Codes, ByVal subject_id_ As Integer, ByVal subject_type_ As Integer)
        load(code_, subject_id_, subject_type_)
    End Sub
    Sub New(ByVal code_ As TS_Rules_Codes, ByVal subject_id_ As Integer, ByVal subject_type_ As Integer, ByVal cn As Devart.Data.MySql.MySqlConnection)
        load(code_, subject_id_, subject_type_, cn)
    End Sub

    Function load(ByVal code_ As TS_Rules_Codes, ByVal subject_id_ As Integer, ByVal subject_type_ As Integer) As Boolean
        Using cn As Devart.Data.MySql.MySqlConnection = ToolKit.mysql.NewCN(False)
            Return load(code_, subject_id_, subject_type_, cn)
        End Using
    End Function
    ''' <summary>
    ''' Returns True only when a row is found. Otherwise the key fields are set, id is cleared and the
    ''' values stay as they were, so a later save targets these keys.
    ''' </summary>
    Function load(ByVal code_ As TS_Rules_Codes, ByVal subject_id_ As Integer, ByVal subject_type_ As Integer, ByVal cn As Devart.Data.MySql.MySqlConnection) As Boolean
        Dim dt As DataTable = ToolKit.mysql.FillDT("SELECT * FROM ts_rules WHERE rls_code = @code And rls_subj_id = @sid And rls_subj_type = @stype LIMIT 1", cn, code_, subject_id_, subject_type_)

        If (dt.Rows.Count > 0) Then
            Dim r As DataRow = dt.Rows(0)
            id = r("rls_id")
            code = r("rls_code")
            subject_id = r("rls_subj_id")
            subject_type = r("rls_subj_type")
            ' DBNull becomes Nothing. Load_Rounding reads Nothing as a missing value and falls
            ' back to the default encoded settings.
            value1 = If(IsDBNull(r("rls_value1")), Nothing, r("rls_value1"))
            value2 = If(IsDBNull(r("rls_value2")), Nothing, r("rls_value2"))
            Return True
        End If
        id = 0
        subject_id = subject_id_
        subject_type = subject_type_
        code = code_
        Return False
    End Function

    ReadOnly Property exist As Boolean
        Get
            ' True only after a row was loaded, found by save, or inserted.
            Return id > 0
        End Get
    End Property
    Function save(ByVal cn As Devart.Data.MySql.MySqlConnection) As Integer
        If (id = 0) Then
            ' This lookup lets an instance built only from key fields, as Save_Rounding does,
            ' update the existing row instead of adding a duplicate.
            Dim ID_found = mysql.Scalar("SELECT rls_id FROM ts_rules WHERE rls_code = @code And rls_subj_id = @sid And rls_subj_type = @stype", cn, code, subject_id, subject_type)
            ' Guards the case where no row matched and no numeric id came back.
            If IsNumeric(ID_found) Then
                id = ID_found
            End If
        End If
        If (id = 0) Then
            Dim q = "INSERT INTO ts_rules (rls_code, rls_name, rls_subj_id, rls_subj_type, rls_value1, rls_value2) VALUES (@code, @name, @sid, @stype, @val1, @val2)"
            id = mysql.Execute_ReturnInsert(q, cn, code, name, subject_id, subject_type, value1, value2)
        Else
            ' The key columns are rewritten too, so changing code or subject on a loaded rule
            ' moves that row to the new key.
            mysql.Execute("UPDATE ts_rules SET rls_code = @code, rls_name = @name, rls_subj_id = @sid, rls_subj_type = @stype, rls_value1 = @val1, rls_value2 = @val2 WHERE rls_id = @id", cn, code, name, subject_id, subject_type, value1, value2, id)
        End If
        Return id
    End Function
    Function save() As Integer
        Using cn As Devart.Data.MySql.MySqlConnection = ToolKit.mysql.NewCN(False)
            Return save(cn)
        End Using
    End Function
    Function delete(ByVal cn As Devart.Data.MySql.MySqlConnection) As Boolean
        ' Deleting a rule that was never stored counts as success.
        If Not exist Then
            Return True
        End If

        ' On failure id is kept, so exist stays True and the delete can be retried.
        If Not mysql.Execute("DELETE FROM ts_rules WHERE rls_id = @id", cn, id) Then
            Return False
        End If

        id = 0
        Return True
    End Function
    Function delete() As Boolean
        Using cn As Devart.Data.MySql.MySqlConnection = ToolKit.mysql.NewCN(False)
            Return delete(cn)
        End Using
    End Function
End Class
