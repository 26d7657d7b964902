Imports xengine
Imports System.Runtime.InteropServices
''' <summary>
''' The IDispatch-only interface lets late-bound COM clients call GetCBG by name; every argument and
''' the result are plain strings.
''' </summary>
<Guid("A94F0628-DB20-42C5-96B5-D4A4C7B589C4"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IDGroup
    Property MyProperty() As String
    Function GetCBG(ByVal ptd As String, ByVal ad As String, ByVal dd As String, ByVal bd As String, ByVal bw As String, ByVal sex As String, ByVal dds As String, ByVal diag As String, ByVal proc As String, ByVal adl As String, ByVal adl2 As String, ByVal sp As String, ByVal sr As String, ByVal si As String, ByVal sd As String) As String
End Interface

''' <summary>
''' Because ClassInterfaceType.None is set, COM clients reach the class only through IDGroup, so
''' only MyProperty and GetCBG are exposed that way.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class NORLARELGroup
    Implements IDGroup

    Public a() As ClassInterfaceAttribute
    Public g As DrgGrouper
    Public g2 As InaCbgResultProcessor
    Public gm As DataGateway
    Public version As String = "4.1.2"
    ''' <summary>
    ''' The getter returns a fixed build string, separate from the version field, and the setter
    ''' discards any value assigned.
    ''' </summary>
    Public Property MyProperty() As String Implements IDGroup.MyProperty
        Get
            Return "4.1.2.02022019"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Private ReadOnly key As Byte() = System.Text.Encoding.ASCII.GetBytes("KEY-PLACEHOLDER-24BYTES!")
    Private ReadOnly iv As Byte() = System.Text.Encoding.ASCII.GetBytes("IV-PLACE")
    ''' <summary>
    ''' checklicense uses this cTripleDES instance to encrypt the date it writes to sys.dat and to
    ''' decrypt it when the file is read back.
    ''' </summary>
    Private des As New cTripleDES(key, iv)
    Public Function GetCBG(ByVal ptd As String, ByVal ad As String, ByVal dd As String, ByVal bd As String, ByVal bw As String, ByVal sex As String, ByVal dds As String, ByVal diagslist As String, ByVal procslist As String, ByVal adl As String, ByVal adl2 As String, ByVal sp As String, ByVal sr As String, ByVal si As String, ByVal sd As String) As String Implements IDGroup.GetCBG
        ' gm, g and g2 are replaced with new instances on each call, so nothing carries over
        ' between calls.
        gm = New DataGateway
        If checklicense() = True Then
            Dim los As String
            Dim ageInYears As String
            Dim ageInDays As String
            Dim procs As List(Of String)
            Dim diags As List(Of String)
            Dim result As String
            procs = New List(Of String)
            diags = New List(Of String)
            ' Split keeps empty entries, and the first entry is the primary diagnosis used at 53
            ' and 88; for example "A09;E86" gives diags(0) = "A09".
            For Each diag As String In diagslist.Split(";")
                diags.Add(diag)
            Next
            For Each proc As String In procslist.Split(";")
                procs.Add(proc)
            Next
            ' Both ends of the stay are counted: admission 2024-01-01 and discharge 2024-01-03
            ' give a DateDiff of 2, so los is 3.
            los = CStr(DateDiff(DateInterval.Day, CDate(ad), CDate(dd))) + 1
            ' DateDiff by year counts calendar-year boundaries, so birth on 2023-12-31 and
            ' admission on 2024-01-01 give 1, even though the patient is one day old.
            ageInYears = DateDiff(DateInterval.Year, CDate(bd), CDate(ad))
            ageInDays = CStr(DateDiff(DateInterval.Day, CDate(bd), CDate(ad))) + 1
            ' ageInDays is only kept when ageInYears is 0, so it describes infants under one
            ' calendar year; a baby admitted on its birth date gets 1.
            If Val(ageInYears) > 0 Then
                ageInDays = 0
            End If
            result = gm.validatedata2(ptd, ad, dd, los, bd, ageInYears, ageInDays, bw, sex, dds, diags(0), diags, procs)
            If result = "valid" Then
                Dim isInpatient As Boolean
                Dim isNewborn As Boolean
                Dim isYoung As Boolean
                Dim isOld As Boolean
                Dim isMale As Boolean
                Dim message As String
                isInpatient = False
                isNewborn = False
                isYoung = False
                isOld = False
                isMale = False
                message = ""
                ' Newborn means ageInDays from 1 through 7; the value 0 set for older patients at
                ' 51 never qualifies.
                If System.Convert.ToDouble(ageInDays) > 0 And System.Convert.ToDouble(ageInDays) < 8 Then
                    isNewborn = True
                End If
                If sex = "1" Then
                    isMale = True
                End If
                If ptd = "1" Then
                    isInpatient = True
                End If
                If Val(ageInYears) < 10 Then
                    isYoung = True
                End If
                g = New DrgGrouper
                result = g.GetDRG(diags, procs, isInpatient, isNewborn, isYoung, isOld, isMale, message)
                g2 = New InaCbgResultProcessor
                If procs.Count = 0 Then
                    procs.Add("")
                End If
                ' processresult2 takes the raw DRG from GetDRG together with sex, discharge
                ' status, birth weight and the young flag.
                result = g2.processresult2(result, sex, dds, bw, isYoung, procs, diags)
            End If
            ' If validation fails, result still holds the validatedata2 message, and that message
            ' goes through the same special-group lookups below.
            Dim specials As String
            specials = GetSpecialGroups(result, CInt(los), adl, adl2, diags(0).Trim)
            ' This requires result to contain at least one hyphen; for example "A-1-01-I" gives
            ' cbg "A-1-01".
            Dim cbg As String = result.Substring(0, result.LastIndexOf("-"))
            Dim spp As String
            Dim spr As String
            Dim spi As String
            Dim spd As String
            spp = GetSpecialGroups(sp, cbg, diags, procs)
            spr = GetSpecialGroups(sr, cbg, procs)
            spi = GetSpecialGroups(si, cbg, procs)
            spd = GetSpecialGroups(sd, cbg, diags)
            ' The returned string has six semicolon-separated fields: the group, then specials,
            ' spp, spr, spi and spd, and any of the last five can be "None".
            result &= ";" & specials & ";" & spp & ";" & spr & ";" & spi & ";" & spd
            Return result
        Else
            Return "License Expired. Please Contact Fabrikam."
        End If
    End Function
    ''' <summary>
    ''' Group codes that start with "X" skip the repository lookup and return "None".
    ''' </summary>
    Public Function GetSpecialGroups(ByVal CBG As String, ByVal los As Integer, ByVal adl As String, ByVal adl2 As String, ByVal pd1 As String) As String
        If Not CBG.StartsWith("X") Then
            Dim ss As New SpecialGroupRepository
            Return ss.specialgroup(CBG, los, adl, adl2, pd1)
        Else
            Return "None"
        End If
    End Function
    Public Function GetSpecialGroups(ByVal SG As String) As String
        If Not SG.Equals("None") Then
            Dim ss As New SpecialGroupRepository
            Return ss.specialgroup(SG)
        Else
            Return "None"
        End If
    End Function
    ''' <summary>
    ''' A lookup happens only when the group does not start with "X" and the special code is not
    ''' "None"; the four-argument overload below applies the same rule.
    ''' </summary>
    Public Function GetSpecialGroups(ByVal SG As String, ByVal CBG As String, ByVal itemlist As List(Of String)) As String

        If (Not CBG.StartsWith("X")) AndAlso (Not SG.Equals("None")) Then
            Dim ss As New SpecialGroupRepository
            Return ss.specialgroup(SG, CBG, itemlist)
        Else
            Return "None"
        End If
    End Function
    Public Function GetSpecialGroups(ByVal SG As String, ByVal CBG As String, ByVal itemlist As List(Of String), ByVal itemlist2 As List(Of String)) As String

        If (Not CBG.StartsWith("X")) AndAlso (Not SG.Equals("None")) Then
            Dim ss As New SpecialGroupRepository
            Return ss.specialgroup(SG, CBG, itemlist, itemlist2)
        Else
            Return "None"
        End If
    End Function

    ''' <summary>
    ''' The check passes only while today is before the fixed expiry date, and it keeps in sys.dat
    ''' the latest date it has seen, encrypted.
    ''' </summary>
    Public Function checklicense() As Boolean

        Dim DBpath As String = "sys.dat"
        Dim UserPath As String = "C:\Casemix\dat\EG41\"
        Dim raw As String = "C:\Casemix\dat"
        If Not My.Computer.FileSystem.DirectoryExists(UserPath) Then
            My.Computer.FileSystem.CreateDirectory(UserPath)
        End If
        Dim exp, created As Date
        exp = New DateTime(2024, 12, 31, 0, 0, 0, 0)
        created = New DateTime(2024, 6, 11, 0, 0, 0, 0)
        ' On the first run, the file is created and stamped with today's date, and then today is
        ' checked against the created–exp window.
        If Not IO.File.Exists(UserPath & DBpath) Then
            System.IO.File.Create(UserPath & DBpath).Dispose()
            Dim objWriter As New IO.StreamWriter(UserPath & DBpath)
            objWriter.Write(des.Encrypt(CStr(Today())))
            objWriter.Close()
            If Today > exp Or Today < created Then
                Return False
            End If
            IO.File.SetAttributes(UserPath, IO.FileAttributes.Hidden)
            IO.File.SetAttributes(raw, IO.FileAttributes.Hidden)
        Else
            Dim m, n As Integer
            Dim od As String = ""
            Dim objReader As New IO.StreamReader(UserPath & DBpath)
            Do While objReader.Peek() <> -1
                Try
                    ' Any line that fails to decrypt makes the check fail at once.
                    od = des.Decrypt(od & objReader.ReadLine() & vbCrLf)
                Catch ex As Exception
                    Return False
                End Try
            Loop
            Try
                m = CStr(DateDiff(DateInterval.Day, Today, exp))
                n = CStr(DateDiff(DateInterval.Day, CDate(od), exp))
            Catch ex As Exception
                Return False
            End Try

            Dim diff As Integer = n - m

            If m < 1 Then
                Return False

            End If
            If diff < -1 Then
            ElseIf CDate(od) < created Then
                Return False
            End If

            ' The reader is closed before a writer reopens the same file.
            objReader.Close()
            Dim objWriter As New IO.StreamWriter(UserPath & DBpath)
            ' The later of today and the stored date is written back, so the stored date never
            ' moves backward.
            If Today > CDate(od) Then
                objWriter.Write(des.Encrypt(CStr(Today())))
            Else
                objWriter.Write(des.Encrypt(od))
            End If
            objWriter.Close()
        End If

        Return True
    End Function
End Class
