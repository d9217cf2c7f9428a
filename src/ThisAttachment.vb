''' <summary>
''' Plain data holder for one attachment's key, names and custom field strings.
''' </summary>
Public Class ThisAttachment

    Public Key As String
    Public Name As String
    Public FileName As String
    Public CustomFieldNames As String
    Public CustomFieldValues As String

End Class
