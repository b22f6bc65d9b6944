' Holds the tool's SQL access data, work directory, notification servers and API URLs, and moves
' them to and from a JSON file with Newtonsoft.Json. Load picks a path, copies each field from a
' freshly deserialized instance into this one and passes the password through XEncrypt. Save
' writes the instance as it stands. Neither method throws; both return False on failure.
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Hält die Systemeinstellungen für das ActiveDirectory-Tool. 
''' </summary>
Public Class ALNOVIOSettings

    Public Sub New()

    End Sub

    Private Const DEFAULTFILENAME As String = "settings.json"

    Public Property SqlHost As String = String.Empty

    Public Property SqlInstance As String = String.Empty

    Public Property SqlUser As String = String.Empty

    Public Property SqlPassword As String = String.Empty

    ''' <summary>
    ''' Systemsetting, welches Arbeitsverzeichnis zu Grunde liegt
    ''' </summary>
    Public Property WorkDir As String = String.Empty

    Public Property NotificationServerInternal As String = String.Empty

    Public Property NotificationServerExternal As String = String.Empty

    Public Property ApiUrlExternal As String = String.Empty

    Public Property ApiUrlInternal As String = String.Empty

    ''' <summary>
    ''' Public and read-only, so Json.NET writes it into the file on Save but cannot set it when
    ''' deserializing.
    ''' </summary>
    Public ReadOnly Property CurrentFileName As String
        Get
            Return mFileName
        End Get
    End Property

    ''' <summary>
    ''' Only Load sets this, even when the file then turns out not to exist; Save leaves it
    ''' unchanged.
    ''' </summary>
    Private mFileName As String = String.Empty

    ''' <summary>settings.json in the folder of the executing assembly, used by Load and Save when no file name is given.</summary>
    Private Shared Function DefaultFilePath() As String
        Return Path.Combine(New DirectoryInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).Parent.FullName, DEFAULTFILENAME)
    End Function

    Public Function Load(Optional filename As String = "") As Boolean
        Dim result = False
        If String.IsNullOrWhiteSpace(filename) Then
            mFileName = DefaultFilePath()
        Else
            mFileName = filename
        End If

        ' A missing file returns False and leaves every property as it was. An empty file makes
        ' DeserializeObject return Nothing, so the next read throws; that is caught and also
        ' returns False.
        If File.Exists(mFileName) Then
            Try
                ' die Settings laden ...
                Dim loadedSettings = JsonConvert.DeserializeObject(Of ALNOVIOSettings)(File.ReadAllText(mFileName))
                Me.SqlHost = loadedSettings.SqlHost
                Me.SqlInstance = loadedSettings.SqlInstance
                Me.SqlUser = loadedSettings.SqlUser

                Me.SqlPassword = XEncrypt(loadedSettings.SqlPassword)


                Me.NotificationServerExternal = loadedSettings.NotificationServerExternal
                Me.NotificationServerInternal = loadedSettings.NotificationServerInternal
                Me.ApiUrlExternal = loadedSettings.ApiUrlExternal
                Me.ApiUrlInternal = loadedSettings.ApiUrlInternal
                Me.WorkDir = loadedSettings.WorkDir

                result = True
            Catch ex As Exception
                result = False
            End Try
        End If

        Return result
    End Function

    Public Function Save(Optional filename As String = "") As Boolean
        Dim result As Boolean = False

        If String.IsNullOrWhiteSpace(filename) Then
            filename = DefaultFilePath()
        End If

        Dim json = JsonConvert.SerializeObject(Me)


        Try
            ' The old file is deleted before writing, so if WriteAllText then fails, the previous
            ' settings are gone and False is returned.
            If File.Exists(filename) Then
                File.Delete(filename)
            End If

            File.WriteAllText(filename, json)

            If File.Exists(filename) Then
                result = True
            End If

        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reverses the string and turns each character code k into CLng((k + 23) * 2.5), padded to at
    ''' least three digits. For example, "AB" gives B (66 → 222.5, rounded to even 222) and then A
    ''' (65 → 220), so the result is "222220". An empty string gives an empty result.
    ''' </summary>
    Public Shared Function XEncrypt(pwd As String) As String
        Dim result As String = String.Empty
        Dim l, i, j, k As Long
        l = Len(pwd)
        Dim p(l) As Long
        j = 1
        For i = l To 1 Step -1
            k = Asc(Mid(pwd, i, 1))
            p(j) = CLng((k + 23) * 2.5)
            j = j + 1
        Next i
        For i = 1 To l
            result = result & Format(p(i), "000")
        Next i

        Return result
    End Function


End Class
