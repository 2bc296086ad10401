' Stand-in for the program's hidden string and number table, which is not in this source.
' It holds no values: ReadString names the offset it was asked for and ReadInt32 gives 0.
Namespace Embedded
    Public Class StringTable
        Public Shared Function ReadString(ByVal offset As Integer) As String
            Return "[string " & offset & "]"
        End Function
    End Class

    Public Class ResourceBlob
        Public Shared Function ReadInt32(ByVal offset As Integer) As Integer
            Return 0
        End Function
    End Class
End Namespace
