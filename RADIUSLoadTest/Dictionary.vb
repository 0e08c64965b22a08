''' <summary>
''' Loads attribute definitions from radius.txt in the application base directory into a shared
''' list, and looks them up by code, by name, or by vendor and vendor code. Load must run before the
''' lookups, because the list starts empty. Load turns each ATTRIBUTE or VENDORATTR line into an
''' Attribute with six per-packet-type flags. Each lookup scans the list in order and returns the
''' first match, or Nothing.
''' </summary>
Public Class Dictionary

    ''' <summary>
    ''' Filled only by Load, in file order, so a duplicate code or name resolves to the earliest
    ''' line.
    ''' </summary>
    Public Shared Radius As New ArrayList
    'Возвращает атрибут словаря по коду
    Public Shared Function GetAttrib(ByVal Code As Integer) As Attribute
        Dim Attr As Attribute

        For Each Attr In Radius
            If Attr.Code = Code Then
                Return Attr
            End If
        Next

        Return Nothing
    End Function
    'Возвращает атрибут словаря по имени
    Public Shared Function GetAttrib(ByVal Name As String) As Attribute
        Dim Attr As Attribute
        If IsNothing(Name) Then
            Return Nothing
        End If
        For Each Attr In Radius
            If StrComp(Attr.Name, Name, CompareMethod.Text) = 0 Then
                Return Attr
            End If
        Next

        Return Nothing
    End Function
    'Возвращает VSA атрибут словаря по коду производителя и номеру атрибута
    Public Shared Function GetVSA(ByVal Vendor As Integer, ByVal Code As Integer) As Attribute
        Dim Attr As Attribute

        For Each Attr In Radius
            If Attr.Vendor = Vendor AndAlso Attr.VSACode = Code Then
                Return Attr
            End If
        Next

        Return Nothing
    End Function
    'Возвращает VSA атрибут словаря по коду производителя, номеру атрибута и имени
    Public Shared Function GetVSA(ByVal Vendor As Integer, ByVal Code As Integer, ByVal Name As String) As Attribute
        Dim Attr As Attribute

        For Each Attr In Radius
            If Attr.Vendor = Vendor AndAlso Attr.VSACode = Code AndAlso StrComp(Attr.Name, Name, CompareMethod.Text) = 0 Then
                Return Attr
            End If
        Next

        Return Nothing
    End Function
    'Загружает словарь
    Public Shared Sub Load()
        ' Clearing first makes a reload replace the list rather than append to it.
        Radius.Clear()
        Dim tfIn As System.IO.StreamReader
        Dim line As String
        Dim NewAttrib As Attribute
        Dim i As Integer
        Dim Keyword As String
        Try
            'Открываем файл для чтения
            tfIn = New System.IO.StreamReader(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "radius.txt"))
            Do While True
                line = tfIn.ReadLine()
                If line Is Nothing Then Exit Do
                'Удаляем из строки все табулы
                line = Trim(line.Replace(Chr(9), " "))
                If Not (Left(line, 1) = "#" Or line = "") Then
                    Keyword = GetTextParam(line, 1).ToUpper
                    If Keyword = "ATTRIBUTE" Then
                        ' ATTRIBUTE lines read "name code type", followed by six flags starting at
                        ' field 5. The type is stored lower-cased.
                        NewAttrib = New Attribute(GetTextParam(line, 2), CInt(GetTextParam(line, 3)), GetTextParam(line, 4).ToLower)

                        i = 5
                    ElseIf Keyword = "VENDORATTR" Then
                        ' VENDORATTR fields are vendor (2), name (3), vendor code (4) and type
                        ' (5), with flags from field 6. The code is fixed at 26, the RADIUS
                        ' Vendor-Specific attribute.
                        NewAttrib = New Attribute(GetTextParam(line, 3), 26, GetTextParam(line, 5).ToLower, CInt(GetTextParam(line, 4)), CInt(GetTextParam(line, 2)))

                        i = 6
                    Else
                        ' Other keywords, such as VALUE or VENDOR, add no attribute.
                        Continue Do
                    End If
                    ' Val gives 0 for a missing or non-numeric flag, so a line that stops after
                    ' its Access-Request flag marks the other five packet types 0.
                    NewAttrib.UsedIn.Add(PacketType.Access_Request, Val(GetTextParam(line, i)))
                    NewAttrib.UsedIn.Add(PacketType.Access_Accept, Val(GetTextParam(line, i + 1)))
                    NewAttrib.UsedIn.Add(PacketType.Access_Reject, Val(GetTextParam(line, i + 2)))
                    NewAttrib.UsedIn.Add(PacketType.Access_Challenge, Val(GetTextParam(line, i + 3)))
                    NewAttrib.UsedIn.Add(PacketType.Accounting_Request, Val(GetTextParam(line, i + 4)))
                    NewAttrib.UsedIn.Add(PacketType.Accounting_Response, Val(GetTextParam(line, i + 5)))
                    Radius.Add(NewAttrib)
                End If
            Loop

        Catch eOpen As System.IO.IOException
            ' An IOException ends loading silently, keeping whatever attributes were already
            ' added.
            Return
        Finally
            'Закрываем файл
            If tfIn IsNot Nothing Then
                tfIn.Close()
            End If
            tfIn = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the 1-based Nth space-separated field, skipping runs of spaces with LTrim. For
    ''' "ATTRIBUTE User-Name 1 string" with N=3, two cuts leave "1 string", so it returns "1". With
    ''' N=4, the last field has no space and is returned whole. With N=5, it returns "".
    ''' </summary>
    Private Shared Function GetTextParam(ByVal Line As String, ByVal N As Integer) As String
        Dim i, pos As Integer
        Dim Rest As String = Line

        For i = 1 To N
            pos = InStr(Rest, " ")
            If pos = 0 Then
                If i = N Then
                    Return Rest
                Else
                    Return ""
                End If
            End If
            GetTextParam = Left(Rest, pos - 1)
            Rest = LTrim(Mid(Rest, pos + 1))
        Next
    End Function
End Class
