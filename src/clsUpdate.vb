' Checks whether a newer version of a program appears in a remote text list of name and version
' pairs. Each CheckUpdate overload reduces its input to a program name and a three-part version
' string and passes them to the main overload. That overload loads the list into the shared
' dictionary with BuildDictionary, then has NewExists compare the parts. An empty result means no
' newer version or no usable list; otherwise the listed version is returned.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Net.NetworkInformation
Imports System.Windows
Public Class clsUpdate
    ''' <summary>
    ''' Maps each program name to its listed version, and is rebuilt on every check.
    ''' </summary>
    Private Shared dict As Dictionary(Of String, String)
    Private Const VersionFile As String = "http://updates.example/Versions.txt"
    Public Shared Function CheckUpdate(ByVal ProgName As String, ByVal CurrentVersion As String) As String
        Try
            If NetworkInterface.GetIsNetworkAvailable = False Then Return String.Empty
            If BuildDictionary() = False Then
                Return String.Empty
            End If

            If dict.ContainsKey(ProgName) = False Then Return String.Empty
            ' An exact text match means up to date; otherwise NewExists decides, so a listed
            ' version older than the current one also gives an empty result.
            If dict(ProgName) = CurrentVersion Then Return String.Empty

            Dim newVer As String = dict(ProgName)
            If NewExists(ProgName, CurrentVersion) = False Then
                Return String.Empty
            Else
                Return newVer
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Public Shared Function CheckUpdate(ByVal assembly As Reflection.Assembly) As String
        Dim nameparts As String() = assembly.FullName.Split(","c)
        Dim progname As String = nameparts(0)
        Dim progversion As String() = nameparts(1).Split("="c)(1).Split("."c)
        Dim sversion As String = String.Join(".", progversion(0), progversion(1), progversion(2))

        Return CheckUpdate(progname, sversion)
    End Function

    Public Shared Function CheckUpdate() As String
        Dim currver As Version = My.Application.Info.Version
        ' Major.Minor.Build only, matching the three-part form that NewExists compares; the
        ' revision is dropped.
        Dim sversion As String = String.Format("{0}.{1}.{2}", currver.Major, currver.Minor, currver.Build)
        currver = Nothing

        Return CheckUpdate(My.Application.Info.ProductName, sversion)
    End Function

    Private Shared Function BuildDictionary() As Boolean
        Dim AllOK As Boolean = False
        Try
            dict = New Dictionary(Of String, String)
            Dim webreq As WebClient = New WebClient()
            Dim stm As Stream
            Try
                webreq.Headers.Add("User-Agent: Other")
                stm = webreq.OpenRead(VersionFile)
            Catch ex As Exception
                ' A failed download returns False without showing an error, so an unreachable list
                ' gives an empty result silently.
                Return False
            Finally
                ' The response stream stays readable after the client is disposed.
                webreq.Dispose()
            End Try

            ' The reader closes the response stream, which frees the connection for the next check.
            Using sr As StreamReader = New StreamReader(stm)
                ' EndOfStream waits for the next part of the list, where Peek gives up when the
                ' part read so far is used up.
                While Not sr.EndOfStream
                    ' Split with no arguments splits on whitespace; only lines that give exactly
                    ' two parts are kept, e.g. "Prog 1.2.3".
                    Dim parts As String() = sr.ReadLine.Split
                    If parts.Count = 2 Then
                        ' Add throws on a repeated name, which goes to the outer Catch, shows the
                        ' error and returns whatever AllOK held by then.
                        dict.Add(parts(0), parts(1))
                        ' A list with no valid lines counts as a failure.
                        AllOK = True
                    End If
                End While
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return AllOK

    End Function


    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            ' Parts are compared as integers, so 1.10.0 is newer than 1.9.0 although it sorts
            ' lower as text; e.g. current 1.2.3 against listed 1.3.0 returns True at the minor
            ' part.
            Dim cur As String() = CurrentVersion.Split("."c)
            Dim newest As String() = dict(ProgName).Split("."c)

            If CInt(cur(0)) > CInt(newest(0)) Then Return False
            If CInt(cur(0)) < CInt(newest(0)) Then Return True
            If CInt(cur(1)) > CInt(newest(1)) Then Return False
            If CInt(cur(1)) < CInt(newest(1)) Then Return True
            If CInt(cur(2)) > CInt(newest(2)) Then Return False
            If CInt(cur(2)) < CInt(newest(2)) Then Return True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        ' Reached when all three parts are equal, or when a part is missing or not a number and
        ' the error has been shown.
        Return False
    End Function

End Class
