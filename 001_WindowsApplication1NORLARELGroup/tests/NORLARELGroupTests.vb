''' <summary>
''' Tests NORLARELGroup and the grouping steps it calls against live database tables. Each test
''' first seeds those tables through Db.Put, which replaces any row with the same key, so reruns
''' start from known data. One test passes a record through validatedata2, GetDRG, processresult2
''' and GetSpecialGroups, each step taking the previous result. The others call GetSpecialGroups
''' overloads directly, one overload per test: by stay length and two scores, by special code alone,
''' by code with group and diagnoses, and by code with group, diagnoses and procedures.
''' </summary>
Public Class NORLARELGroupTests
    <Fact>
    Public Sub GetCBGAnswersThatTheLicenceHasExpired()
        Dim group As New NORLARELGroup()

        ' An expired licence makes GetCBG return a message instead of a group string, and
        ' checklicense then reports False.
        Assert.Equal("License Expired. Please Contact Fabrikam.",
                     group.GetCBG("1", "2024-01-01", "2024-01-05", "1980-01-01", "0", "2", "1", "U10.0", "", "30", "30", "None", "None", "None", "None"))
        Assert.False(group.checklicense())
    End Sub

    <Fact>
    Public Sub OneRecordRunsThroughTheGroupingChain()
        ' The diagnosis is stored without its dot as U100, while the lists below pass U10.0.
        Db.Put("alt_diagnoses", "Code", "U100", "Severity", 1, "Inpatient", "U-4-10")
        Db.Put("ina_sacgroups", "code", "U-4-10", "lists", "")
        Dim diags As New List(Of String) From {"U10.0"}
        Dim procs As New List(Of String) From {""}
        Dim message As String = ""

        ' The steps and arguments GetCBG takes for an inpatient woman of 44 staying 50 days.
        Dim vdr As String = New DataGateway().validatedata2("1", "2024-01-01", "2024-02-19", "50", "1980-01-01", "44", "0", "0", "2", "1", diags(0), diags, procs)
        Assert.Equal("valid", vdr)
        vdr = New DrgGrouper().GetDRG(diags, procs, True, False, False, False, False, message)
        Assert.Equal("U-4-10-1", vdr)
        vdr = New InaCbgResultProcessor().processresult2(vdr, "2", "1", "0", False, procs, diags)
        ' The numeric suffix 1 from GetDRG comes back from processresult2 as the roman I.
        Assert.Equal("U-4-10-I", vdr)
        ' The seeded sub-acute row has an empty list, and a 50-day stay still yields the sub-acute
        ' group, so an empty list accepts this diagnosis.
        Assert.Equal("SU-4-10-II;None", New NORLARELGroup().GetSpecialGroups(vdr, 50, "30", "30", diags(0)))
    End Sub

    <Fact>
    Public Sub SubAcuteAndChronicGroupsFollowTheStayAndADL()
        Db.Put("ina_sacgroups", "code", "U-4-20", "lists", "U200,U201")
        Dim group As New NORLARELGroup()

        Assert.Equal("SU-4-20-II;None", group.GetSpecialGroups("U-4-20-I", 50, "30", "50", "U200"))
        ' At 104 days both groups appear: sub-acute with weight II and chronic with weight IV,
        ' joined by a semicolon.
        Assert.Equal("SU-4-20-II;CU-4-20-IV", group.GetSpecialGroups("U-4-20-I", 104, "30", "50", "U201"))
        Db.Put("ina_sacgroups", "code", "S-4-20", "lists", "")
        Assert.Equal("SS-4-20-II;CS-4-20-IV", group.GetSpecialGroups("S-4-20-I", 104, "30", "50", "U201"))
        ' A 42-day stay is below both groups, so each half of the pair reads None.
        Assert.Equal("None;None", group.GetSpecialGroups("U-4-20-I", 42, "30", "50", "U200"))
        Assert.Equal("None;None", group.GetSpecialGroups("U-4-20-I", 50, "30", "50", "U299"))
        ' A group with no ina_sacgroups row returns a single None rather than a pair.
        Assert.Equal("None", group.GetSpecialGroups("X-0-13-X", 50, "30", "50", "U200"))
    End Sub

    <Fact>
    Public Sub ASpecialGroupCodeIsFormattedWithItsWeight()
        Db.Put("ina_specialgroups", "code", "UP01", "code2", "UP01-1", "lists", "", "inacbg", "", "ri", "III")
        Dim group As New NORLARELGroup()

        ' The code is split after its first two letters and the ri value is added, so UP01 with
        ' III gives UP-01-III.
        Assert.Equal("UP-01-III", group.GetSpecialGroups("UP01"))
        Assert.Equal("None", group.GetSpecialGroups("UP99"))
        Assert.Equal("None", group.GetSpecialGroups("None"))
    End Sub

    <Fact>
    Public Sub ASpecialDrugMatchesTheListForItsGroup()
        Db.Put("ina_specialgroups", "code", "UD01", "code2", "UD01-1", "lists", "U400,U401", "inacbg", "U-1-10,U-1-11", "ri", "II")
        Db.Put("ina_specialgroups", "code", "UD02", "code2", "UD02-1", "lists", "U402", "inacbg", "U-1-11", "ri", "I")
        Dim group As New NORLARELGroup()

        Assert.Equal("UD-01-II", group.GetSpecialGroups("UD01", "U-1-11", New List(Of String) From {"U100", "U401"}))
        Assert.Equal("UD-02-I", group.GetSpecialGroups("UD02", "U-1-11", New List(Of String) From {"U402"}))
        Assert.Equal("None", group.GetSpecialGroups("UD01", "U-1-11", New List(Of String) From {"U403"}))
        ' The diagnosis matches, but U-1-12 is missing from the inacbg list, so there is no match.
        Assert.Equal("None", group.GetSpecialGroups("UD01", "U-1-12", New List(Of String) From {"U401"}))
        Assert.Equal("None", group.GetSpecialGroups("UD01", "X-0-13", New List(Of String) From {"U401"}))
    End Sub

    <Fact>
    Public Sub ASpecialProcedureMatchesDiagnosesAndProcedures()
        ' The test expects diagnoses before the # and procedures after it; this overload returns
        ' code2, not a formatted code.
        Db.Put("ina_specialgroups", "code", "US01", "code2", "US01-1", "lists", "U300,U301#U9905", "inacbg", "U-1-12", "ri", "I")
        Db.Put("ina_specialgroups", "code", "US02", "code2", "US02-1", "lists", "U9907,U9908", "inacbg", "U-1-12", "ri", "I")
        Dim group As New NORLARELGroup()
        Dim diags As New List(Of String) From {"U301"}

        Assert.Equal("US01-1", group.GetSpecialGroups("US01", "U-1-12", diags, New List(Of String) From {"U9905"}))
        Assert.Equal("None", group.GetSpecialGroups("US01", "U-1-12", diags, New List(Of String) From {"U9906"}))
        ' US02's list holds only procedures, and U9908 alone is enough to match.
        Assert.Equal("US02-1", group.GetSpecialGroups("US02", "U-1-12", diags, New List(Of String) From {"U9908"}))
        Assert.Equal("None", group.GetSpecialGroups("US01", "U-1-13", diags, New List(Of String) From {"U9905"}))
        Assert.Equal("None", group.GetSpecialGroups("None", "U-1-12", diags, New List(Of String) From {"U9905"}))
    End Sub
End Class
