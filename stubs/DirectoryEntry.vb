' Stand-in for the local users and groups that System.DirectoryServices.DirectoryEntry reaches
' through "WinNT://<machine>,computer"; Mono's DirectoryEntry speaks LDAP only. Declared under the
' real name, so the parts' calls stay as written. The folder that the environment variable
' ACCOUNT_STATE_DIR names holds user/<name> for each local user and group/<name> for each local
' group, the group's file listing its members' names, one a line. A name with no file does not
' exist.
Imports System.IO
Imports System.Reflection

Namespace Global.System.DirectoryServices

    Public Class DirectoryEntry

        Private ReadOnly m_Path As String
        Private ReadOnly m_Name As String
        Friend ReadOnly m_Class As String

        ''' <summary>The computer's entry, e.g. "WinNT://HOST,computer".</summary>
        Public Sub New(ByVal adsPath As String)
            Me.New(adsPath, adsPath.Substring(adsPath.LastIndexOf("/"c) + 1).Split(","c)(0), "computer")
        End Sub

        Friend Sub New(ByVal adsPath As String, ByVal name As String, ByVal schemaClass As String)
            m_Path = adsPath
            m_Name = name
            m_Class = schemaClass
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property Path() As String
            Get
                Return m_Path
            End Get
        End Property

        Public ReadOnly Property Children() As DirectoryEntries
            Get
                Return New DirectoryEntries(m_Path.Split(","c)(0))
            End Get
        End Property

        Friend Shared Function StateFile(ByVal schemaClass As String, ByVal name As String) As String
            Return IO.Path.Combine(Environment.GetEnvironmentVariable("ACCOUNT_STATE_DIR"), schemaClass.ToLower(), name)
        End Function

        ''' <summary>Only a group's "Add" of a member's path; like the provider's, the error comes wrapped.</summary>
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
            If m_Class <> "group" OrElse methodName <> "Add" Then Throw New NotSupportedException(methodName)
            Dim member As String = CStr(args(0)).Substring(CStr(args(0)).LastIndexOf("/"c) + 1)
            Dim members As String = StateFile("group", m_Name)
            If Not File.Exists(StateFile("user", member)) Then
                Throw New TargetInvocationException(New InvalidOperationException("The user name could not be found."))
            End If
            If Array.IndexOf(File.ReadAllLines(members), member) >= 0 Then
                Throw New TargetInvocationException(New InvalidOperationException("The specified account name is already a member of the group."))
            End If
            File.AppendAllText(members, member & Environment.NewLine)
            Return Nothing
        End Function

        ''' <summary>Invoke writes at once, so there is nothing left to commit.</summary>
        Public Sub CommitChanges()
        End Sub

    End Class

    Public Class DirectoryEntries

        Private ReadOnly m_Parent As String

        Friend Sub New(ByVal parentPath As String)
            m_Parent = parentPath
        End Sub

        ''' <summary>Throws when no such user or group exists, as the provider does.</summary>
        Public Function Find(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            If Not File.Exists(DirectoryEntry.StateFile(schemaClassName, name)) Then
                Throw New InvalidOperationException("The " & schemaClassName & " name could not be found.")
            End If
            Return New DirectoryEntry(m_Parent & "/" & name, name, schemaClassName.ToLower())
        End Function

        Public Sub Remove(ByVal entry As DirectoryEntry)
            File.Delete(DirectoryEntry.StateFile(entry.m_Class, entry.Name))
        End Sub

    End Class

End Namespace
