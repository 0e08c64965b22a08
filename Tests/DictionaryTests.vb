<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DictionaryTests
    <Fact>
    Public Sub LoadReadsRadiusTxt()
        ' Names are looked up without regard to case, so the mixed-case name here still finds
        ' Acct-Status-Type.
        Dictionary.Load()
        Assert.Equal("User-Name", Dictionary.GetAttrib(1).Name)
        Dim Attr As RADIUS_Load_Test.Attribute = Dictionary.GetAttrib("acct-status-TYPE")
        Assert.Equal(40, Attr.Code)
        Assert.Equal("integer", Attr.Type)
        Assert.Equal(1, Attr.UsedIn(PacketType.Accounting_Request))
        Assert.Equal(0, Attr.UsedIn(PacketType.Access_Accept))
        Dim VSA As RADIUS_Load_Test.Attribute = Dictionary.GetVSA(9, 101)
        Assert.Equal("h323-credit-amount", VSA.Name)
        ' The vendor attribute reports code 26, the RADIUS Vendor-Specific code, even though
        ' GetVSA finds it by vendor 9 and vendor type 101.
        Assert.Equal(26, VSA.Code)
        Assert.Equal(1, VSA.UsedIn(PacketType.Access_Accept))
        ' Given a name as well, GetVSA returns the very same object, whatever the case of that
        ' name.
        Assert.Same(VSA, Dictionary.GetVSA(9, 101, "H323-Credit-Amount"))
        Assert.Null(Dictionary.GetAttrib("No-Such-Attribute"))
    End Sub

    <Fact>
    Public Sub WithoutFileTheDictionaryIsEmptyAndOtherKeywordsAddNoAttribute()
        Dim Path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "radius.txt")
        ' Renaming keeps the file for the Finally block, which puts it back and reloads so later
        ' tests see the full dictionary.
        File.Move(Path, Path & ".off")
        Try
            Dictionary.Load()
            Assert.Equal(0, Dictionary.Radius.Count)

            File.WriteAllText(Path, "VENDOR Cisco 9" & vbLf & "ATTRIBUTE Service-Type 6 integer 1 1 0 0 1 0" & vbLf & "VALUE Service-Type Login-User 1" & vbLf)
            Dictionary.Load()
            Assert.Equal(6, Dictionary.GetAttrib("Service-Type").Code)
            ' Only the ATTRIBUTE line adds an entry; the VENDOR and VALUE lines leave the count at
            ' 1.
            Assert.Equal(1, Dictionary.Radius.Count)
        Finally
            File.Delete(Path)
            File.Move(Path & ".off", Path)
            Dictionary.Load()
        End Try
    End Sub
End Class
