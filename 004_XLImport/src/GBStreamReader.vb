' Drops characters that XML does not allow from a text file as it is read, so a parser reading
' through this stream never receives them. Peek and the one-character Read skip such characters in
' the base stream. The buffered Read, ReadBlock, ReadLine and ReadToEnd are all built on the
' one-character Read, so they filter the same way. Peek consumes the characters it skips, so a
' Read that follows a Peek returns the character that Peek reported.
Imports System.Text
Imports System.IO

Public Class GBStreamReader : Inherits StreamReader

    Public Sub New(ByVal File As String)
        MyBase.New(File)
    End Sub

    ''' <summary>
    ''' Discards invalid characters from the base stream until a valid one is next. It returns that
    ''' character without consuming it, or -1 at end of stream.
    ''' </summary>
    Public Overrides Function Peek() As Integer
        Dim C As Integer = 0
        While C >= 0
            C = MyBase.Peek()
            If isValidChar(C) Then Return C
            If C >= 0 Then MyBase.Read()
        End While
        Return C
    End Function

    ''' <summary>
    ''' Reads past invalid characters and returns the first valid one, or -1 once the stream ends.
    ''' </summary>
    Public Overrides Function Read() As Integer
        Dim C As Integer = 0
        While (C >= 0)
            C = MyBase.Read()
            If isValidChar(C) Then Return C
        End While
        Return C
    End Function

    ''' <summary>
    ''' Only tab, LF, CR and 32 to &HFFFD, the characters XML allows, are kept. The other control
    ''' characters, &HFFFE and &HFFFF, and -1 at end of stream all fail, which is what lets the read
    ''' loops exit.
    ''' </summary>
    Private Function isValidChar(ByVal C As Integer) As Boolean
        Return (C = 9) Or (C = 10) Or (C = 13) Or
            ((C >= AscW(" ")) And (C <= &HFFFD))
    End Function

    ''' <summary>
    ''' Fills the buffer one filtered character at a time, so it returns fewer than count only at
    ''' end of stream. With count 5 and three valid characters left, it returns 3, and then 0 on the
    ''' next call.
    ''' </summary>
    Public Overrides Function Read(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer) As Integer
        If (buffer Is Nothing) Then
            Throw New ArgumentNullException("buffer")
        End If

        If (index < 0) Then
            Throw New ArgumentOutOfRangeException("index")
        End If
        If (count < 0) Then
            Throw New ArgumentOutOfRangeException("count")
        End If
        If ((buffer.Length - index) < count) Then
            Throw New ArgumentException()
        End If

        Dim n As Integer = 0
        Do While (n < count)
            Dim ch As Integer = Read()
            If (ch = -1) Then
                Return n
            End If
            buffer(index + n) = ChrW(ch)
            n += 1
        Loop

        Return n
    End Function

    ''' <summary>
    ''' Adds up the counts from each Read until a call returns 0 or the total reaches count.
    ''' </summary>
    Public Overrides Function ReadBlock(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer) As Integer
        Dim i As Integer
        Dim n As Integer = 0
        Do
            i = Read(buffer, index, count)
            n += i
        Loop While ((i > 0) And (n < count))
        Return n
    End Function

    Public Overrides Function ReadLine() As String
        Dim sb As StringBuilder = New StringBuilder()

        While (True)
            Dim ch As Integer = Read()
            Select Case (ch)
                Case (-1)
                    If (sb.Length > 0) Then
                        Return sb.ToString()
                    Else
                        Return Nothing
                    End If

                Case (10), (13)
                    ' A CR followed by LF ends one line, not two, so ab CR LF cd reads as ab and
                    ' then cd. Peek here also drops any invalid characters that lie between the CR
                    ' and the LF.
                    If (ch = 13) And (Peek() = 10) Then Read()
                    Return sb.ToString()
                Case Else
                    sb.Append(ChrW(ch))
            End Select
        End While
    End Function

    Public Overrides Function ReadToEnd() As String
        Dim buff(999) As Char
        Dim sb As StringBuilder = New StringBuilder(1000)

        ' Reads in chunks of 1000 characters until Read returns 0 at end of stream.
        Dim len As Integer = Read(buff, 0, 1000)
        Do While (len > 0)
            sb.Append(buff, 0, len)
            len = Read(buff, 0, 1000)
        Loop
        Return sb.ToString
    End Function
End Class
