Imports System.IO

''' <summary>
''' Checks HTTP Basic credentials against comma-separated client records read from Cpy.dat and
''' reports the matched name and failure reason through read-once properties.
''' </summary>
Public Class NtripChk
    Private Structure Clidet
        Public Name As String
        Public Cip As String
        Public Ncon As Integer
    End Structure

    ''' <summary>
    ''' Raw lines of Cpy.dat, reloaded on every ChkPwd call, so file edits apply to the next login
    ''' without a restart.
    ''' </summary>
    Dim Clist As New List(Of String)

    Dim m_LastClient As String = "", m_Motif As String = "?"

    ''' <summary>
    ''' Read-once: the stored name is cleared, so a second read returns an empty string until ChkPwd
    ''' sets it again.
    ''' </summary>
    Public ReadOnly Property Lastclient() As String
        Get
            Dim Str As String = m_LastClient
            m_LastClient = ""
            Return Str 'localstring
        End Get
    End Property

    ''' <summary>
    ''' Read-once like Lastclient: resets to "?", so each failure reason is reported only once.
    ''' </summary>
    Public ReadOnly Property Motif() As String
        Get
            Dim Str As String = m_Motif
            m_Motif = "?"
            Return Str ' localstring
        End Get
    End Property


    Dim CliTable As New List(Of Clidet)

    ''' <summary>
    ''' The record layout is field 0 user name, field 2 password and field 7 enabled flag; a line
    ''' needs at least eight fields. A match sets m_LastClient, and a failure also sets m_Motif.
    ''' </summary>
    Public Function ChkPwd(Str As String) As Boolean
        ''Basic base64string == username:Password

        If LoadDat() = False Then Return False
        Dim idx As Integer = Str.IndexOf("Basic")
        If idx = -1 Then Return False
        Str = Str.Substring(idx)
        ' The token after "Basic" is the text following its first space, so "Basic abc" yields
        ' "abc".
        Dim St3 As String() = Str.Split(" "c)
        If St3.Length < 2 Then Return False
        Str = St3(1)
        ' Cutting at CR drops any header text that follows the token on later lines.
        idx = Str.IndexOf(ControlChars.Cr)
        If idx <> -1 Then Str = Str.Substring(0, idx)
        Dim Pwdd() As Byte
        Try
            Pwdd = Convert.FromBase64String(Str)
            Str = Text.Encoding.UTF8.GetString(Pwdd)
        Catch ex As Exception
            Return False
        End Try
        Dim user, psd As String

        ' A limit of 2 splits only at the first colon, so "bob:a:b" gives user "bob" and password
        ' "a:b".
        Dim St4 As String() = Str.Split(New Char() {":"c}, 2)
        If St4.Length < 2 Then Return False
        user = St4(0)
        psd = St4(1)
        For Each itm As String In Clist
            Dim Fields As String() = itm.Split(","c)
            ' The first record whose name matches decides the outcome; later records with the same
            ' name are never checked.
            If Fields.Length > 7 AndAlso Fields(0) = user Then
                St4 = Fields
                ' A record whose enabled field is no boolean counts as not enabled.
                Dim Enabled As Boolean = False
                Try
                    Enabled = CBool(St4(7))
                Catch ex As InvalidCastException
                End Try
                If St4(2) = psd And Enabled Then
                    m_LastClient = St4(0)
                    Return True
                End If
                m_LastClient = St4(0)
                ' A disabled account is reported as "Unauthorized" even when its password is also
                ' wrong.
                If Not Enabled Then
                    m_Motif = "Unauthorized"
                Else
                    m_Motif = "Bad Password"
                End If

                Return False
            End If
        Next
        m_LastClient = user
        m_Motif = "Unknown"
        Return False
    End Function

    ''' <summary>
    ''' Allows at most two connections per client name; the third attempt is refused with a reason
    ''' in m_Motif.
    ''' </summary>
    Private Function IsConnected(Cname As String, Adr As String) As Boolean
        Dim rx As Integer = 0, Cdet As Clidet
        For Each Cdet In CliTable
            If Cdet.Name = Cname Then
                If Cdet.Ncon < 2 Then
                    Cdet.Ncon += 1
                    ' Clidet is a structure, so the loop variable is a copy and the raised count
                    ' must be written back by index.
                    CliTable(rx) = Cdet
                    Return True
                Else
                    m_Motif = "Already Connected #2"
                    Return False
                End If
            End If
            rx += 1
        Next
        ' The first connection for a name adds an entry with Ncon 1, a second raises it to 2, and
        ' a third is refused.
        Cdet = New Clidet
        Cdet.Ncon += 1
        Cdet.Name = Cname
        Cdet.Cip = Adr
        CliTable.Add(Cdet)
        Return True
    End Function

    Private Function LoadDat() As Boolean
        Dim Cpfile As String = Application.StartupPath & "\Cpy.dat"
        If Not File.Exists(Cpfile) Then Return False
        Dim Fdat As New FileStream(Cpfile, FileMode.Open, FileAccess.Read)
        Dim STR2 As New StreamReader(Fdat)
        Dim Str As String = STR2.ReadToEnd
        ' Removing LF first leaves CR as the only line separator for the split.
        Str = Str.Replace(Chr(10), "")
        Dim SplDat() As String = Str.Split(vbCrLf)
        Clist.Clear()
        Clist.AddRange(SplDat)
        STR2.Close()
        STR2.Dispose()
        Return True
    End Function

End Class
