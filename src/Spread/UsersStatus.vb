Imports System.Collections

''' <summary>
''' List of the users currently online, found by their IP address
''' </summary>
Public Class UsersStatus
    Inherits ArrayList

    Public Shared idleTime As TimeSpan
    Public LastClear As DateTime

    Public Sub New()
        LastClear = Now
    End Sub

    ''' <summary>
    ''' Check if a user with the given IP is in the list
    ''' </summary>
    ''' <param name="IP"></param>
    ''' <returns></returns>
    Public Overloads Function Contains(ByVal IP As String) As Boolean
        For i As Integer = 0 To MyBase.Count - 1
            If IP = CType(MyBase.Item(i), UserStatus).IP Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the index of the user with the given IP, or -1 if not found
    ''' </summary>
    ''' <param name="IP"></param>
    ''' <returns></returns>
    Public Overloads Function IndexOf(ByVal IP As String) As Integer
        For i As Integer = 0 To MyBase.Count - 1
            If IP = CType(MyBase.Item(i), UserStatus).IP Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder()
        Dim status As UserStatus
        For i As Integer = 0 To MyBase.Count - 1
            status = CType(MyBase.Item(i), UserStatus)
            sb.Append(status.Name)
            sb.Append(";")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Clears the list when it has been idle too long
    ''' </summary>
    ''' <returns></returns>
    Public Function CleanUp() As Boolean
        If Now - LastClear >= idleTime Then
            Clear()
            LastClear = Now
        End If
    End Function

    ''' <summary>
    ''' Status of a single online user
    ''' </summary>
    Public Class UserStatus
        Public Name As String
        Public LastActivity As DateTime
        Public Path As String
        Public IP As String

        Public Sub New(ByVal IP As String)
            LastActivity = Now
            Me.IP = IP
        End Sub

        Public Sub New(ByVal IP As String, ByVal Name As String)
            LastActivity = Now
            Me.IP = IP
            Me.Name = Name
        End Sub

        Public ReadOnly Property isExpire() As Boolean
            Get
                If Now - LastActivity >= UsersStatus.idleTime Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format("{0}(IP:{1}) ({2}){3}{4}", Name, IP, LastActivity.ToString(), vbCrLf, Path)
        End Function
    End Class
End Class
