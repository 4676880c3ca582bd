Option Compare Text

Imports System.IO
Imports System.Threading

''' <summary>
''' The sites the agent serves: one clsSite for each "name|folder" line of schemas.conf in the
''' config folder, the folder holding the site's config.ini. The object is also the lock that
''' the logger and the table creation take.
''' </summary>
Public Class clsSites
    Private c_Sites As New List(Of clsSite)

    Public Sub New()
        ' Set before the sites are built, because clsSite.New logs and the logger locks on Sites.
        Sites = Me
        Dim SchemaFile As String = configDir & DirSep & schemaFileName
        If Not File.Exists(SchemaFile) Then
            Log("Error -- No site list found at " & SchemaFile)
            Return
        End If
        For Each line As String In File.ReadAllLines(SchemaFile)
            Dim v() As String = Split(line, "|")
            If v.Length < 2 OrElse v(0).Trim = "" Then Continue For
            ' clsSite joins config.ini to the folder without a separator.
            Dim Dir As String = v(1).Trim
            If Not Dir.EndsWith(DirSep) Then Dir &= DirSep
            c_Sites.Add(New clsSite(v(0).Trim, Dir))
        Next
    End Sub

    ''' <summary>
    ''' Starts a run on every site that is not running. A site whose config.ini could not be read
    ''' is tried again first.
    ''' </summary>
    Public Sub RefreshSites()
        For Each Site As clsSite In c_Sites
            If Site.SiteOptions Is Nothing AndAlso Not Site.RefreshSiteOptions() Then Continue For
            If Not Site.RunningBatch Then Site.StartSite()
        Next
    End Sub

    Public Function GetSite(ByVal Name As String) As clsSite
        For Each Site As clsSite In c_Sites
            If Site.SiteName = Name Then Return Site
        Next
        Return Nothing
    End Function

    Public Sub StopAllSites()
        For Each Site As clsSite In c_Sites
            Site.StopSite()
        Next
    End Sub

    Public Sub WaitforAllComplete()
        While AnySiteRunning()
            Thread.Sleep(100)
        End While
        For Each Site As clsSite In c_Sites
            Site.Close()
        Next
    End Sub

    Private Function AnySiteRunning() As Boolean
        For Each Site As clsSite In c_Sites
            If Site.RunningBatch Then Return True
        Next
        Return False
    End Function

    Public Function AnySiteCleaning() As Boolean
        For Each Site As clsSite In c_Sites
            If Site.Cleaning Then Return True
        Next
        Return False
    End Function
End Class
