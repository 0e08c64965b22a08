''' <summary>
''' Byte and exception helpers. MergeArrays joins the given arrays in order through one memory
''' stream, and MD5 hashes that joined buffer, so MD5(a, b) is the hash of a followed by b.
''' GetAllErrorMessages walks the InnerException chain.
''' </summary>
Public Class ByteUtils
    'Склеивает массивы по порядку
    Public Shared Function MergeArrays(ByVal ParamArray Arrays As Byte()()) As Byte()
        Dim Result As New IO.MemoryStream
        For Each Part As Byte() In Arrays
            Result.Write(Part, 0, Part.Length)
        Next
        Return Result.ToArray
    End Function

    Friend Shared Function MD5(ByVal ParamArray Arrays As Byte()()) As Byte()
        Return System.Security.Cryptography.MD5.Create.ComputeHash(MergeArrays(Arrays))
    End Function
End Class

Public Class Tools
    'Сообщения исключения и всех вложенных, каждое с новой строки
    Public Shared Function GetAllErrorMessages(ByVal e As Exception) As String
        ' Starting empty puts a line break before every message, the first included.
        Dim Result As String = ""
        Do While e IsNot Nothing
            Result &= vbNewLine & e.Message
            e = e.InnerException
        Loop
        Return Result
    End Function
End Class
