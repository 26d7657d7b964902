Imports xengine
Imports System.Runtime.InteropServices
<Guid("A94F0628-DB20-42C5-96B5-D4A4C7B589C4"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IDGroup
    Property MyProperty() As String
    Function GetCBG(ByVal ptd As String, ByVal ad As String, ByVal dd As String, ByVal bd As String, ByVal bw As String, ByVal sex As String, ByVal dds As String, ByVal diag As String, ByVal proc As String, ByVal adl As String, ByVal adl2 As String, ByVal sp As String, ByVal sr As String, ByVal si As String, ByVal sd As String) As String
End Interface

<ClassInterface(ClassInterfaceType.None)> _
Public Class NORLARELGroup
    Implements IDGroup

    Public a() As ClassInterfaceAttribute
    Public g As DrgGrouper
    Public g2 As InaCbgResultProcessor
    Public gm As DataGateway
    Public version As String = "4.1.2"
    Public Property MyProperty() As String Implements IDGroup.MyProperty
        Get
            Return "4.1.2.02022019"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Private ReadOnly key As Byte() = System.Text.Encoding.ASCII.GetBytes("KEY-PLACEHOLDER-24BYTES!")
    Private ReadOnly iv As Byte() = System.Text.Encoding.ASCII.GetBytes("IV-PLACE")
    Private des As New cTripleDES(key, iv)
    Public Function GetCBG(ByVal ptd As String, ByVal ad As String, ByVal dd As String, ByVal bd As String, ByVal bw As String, ByVal sex As String, ByVal dds As String, ByVal diagslist As String, ByVal procslist As String, ByVal adl As String, ByVal adl2 As String, ByVal sp As String, ByVal sr As String, ByVal si As String, ByVal sd As String) As String Implements IDGroup.GetCBG
        gm = New DataGateway
        If checklicense() = True Then
            Dim lo As String
            Dim ay As String
            Dim adays As String
            Dim procs As List(Of String)
            Dim diags As List(Of String)
            Dim vdr As String
            procs = New List(Of String)
            diags = New List(Of String)
            For Each itemlist2 As String In diagslist.Split(";")
                diags.Add(itemlist2)
            Next
            For Each itemlist As String In procslist.Split(";")
                procs.Add(itemlist)
            Next
            lo = CStr(DateDiff(DateInterval.Day, CDate(ad), CDate(dd))) + 1
            ay = DateDiff(DateInterval.Year, CDate(bd), CDate(ad))
            adays = CStr(DateDiff(DateInterval.Day, CDate(bd), CDate(ad))) + 1
            If Val(ay) > 0 Then
                adays = 0
            End If
            vdr = gm.validatedata2(ptd, ad, dd, lo, bd, ay, adays, bw, sex, dds, diags(0).ToString, diags, procs)
            If vdr = "valid" Then
                Dim draft As Boolean
                Dim ho As Boolean
                Dim vent As Boolean
                Dim primarysurgery As Boolean
                Dim newborn As Boolean
                Dim gcs As String
                Dim ol As String
                draft = False
                ho = False
                vent = False
                primarysurgery = False
                newborn = False
                gcs = ""
                If System.Convert.ToDouble(adays) > 0 And System.Convert.ToDouble(adays) < 8 Then
                    ho = True
                End If
                If sex = "1" Then
                    newborn = True
                End If
                If ptd = "1" Then
                    draft = True
                End If
                If Val(ay) < 10 Then
                    vent = True
                End If
                ol = ""
                g = New DrgGrouper
                vdr = g.GetDRG(diags, procs, draft, ho, vent, primarysurgery, newborn, gcs)
                g2 = New InaCbgResultProcessor
                If procs.Count > 0 Then
                    ol = procs(0).Trim.ToString
                Else
                    procs.Add("")
                End If
                vdr = g2.processresult2(vdr, sex, dds, bw, vent, procs, diags)
            End If
            Dim specials As String
            specials = GetSpecialGroups(vdr, CInt(lo), adl, adl2, diags(0).ToString.Trim)
            Dim cbg As String = vdr.Substring(0, vdr.LastIndexOf("-"))
            Dim spp As String
            Dim spr As String
            Dim spi As String
            Dim spd As String
            spp = GetSpecialGroups(sp, cbg, diags, procs)
            spr = GetSpecialGroups(sr, cbg, procs)
            spi = GetSpecialGroups(si, cbg, procs)
            spd = GetSpecialGroups(sd, cbg, diags)
            vdr &= ";" & specials & ";" & spp & ";" & spr & ";" & spi & ";" & spd
            Return vdr
        Else
            Return "License Expired. Please Contact Fabrikam."
        End If
    End Function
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

            objReader.Close()
            Dim objWriter As New IO.StreamWriter(UserPath & DBpath)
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
