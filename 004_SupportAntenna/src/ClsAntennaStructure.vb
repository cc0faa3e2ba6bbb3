''' <summary>
''' Plain data holders for JSON-mapped employee records: a customer id with a raw item array, and
''' one user's account fields.
''' </summary>
Public Class emp_details
    Public customer_id As String
    Public items As Newtonsoft.Json.Linq.JArray

End Class
Public Class emp_det
    Public user_name As String
    Public contact_name As String
    ''' <summary>
    ''' Starts as an empty array, not Nothing.
    ''' </summary>
    Public mapped_outlets() As Integer = New Integer() {}
    Public system_access As String
    Public user_email As String
    Public user_gf_role As Short
    Public user_id As String
    Public user_mobile As String
    Public user_password As String
    Public user_pos_role As String
    Public user_role_id As String
    Public user_status As Char
End Class
