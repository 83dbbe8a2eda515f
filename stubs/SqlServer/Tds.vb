' Stand-in for SQL Server: TDS packet framing and token writing, written for VATGenerator's calls only.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Class TdsStream
    Private ReadOnly net As NetworkStream
    Public PacketSize As Integer = 4096
    Private packetId As Byte = 1

    Public Sub New(s As NetworkStream)
        net = s
    End Sub

    Private Sub ReadExact(buf As Byte(), count As Integer)
        Dim got = 0
        While got < count
            Dim n = net.Read(buf, got, count - got)
            If n <= 0 Then Throw New EndOfStreamException()
            got += n
        End While
    End Sub

    ' Reads one message (all packets up to end-of-message); returns its type and the first packet's status.
    Public Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim header(7) As Byte
        Dim first = True
        Do
            ReadExact(header, 8)
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim body(length - 9) As Byte
            ReadExact(body, length - 8)
            ms.Write(body, 0, body.Length)
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    ' Writes one message, split into packets of the negotiated size.
    Public Sub WriteMessage(type As Byte, data As Byte())
        Dim max = PacketSize - 8
        Dim offset = 0
        Do
            Dim n = Math.Min(max, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = type
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(4) = 0
            ' The SPID bytes always carry 51, whereas SQL Server sends the session's own id there.
            packet(5) = 51
            packet(6) = packetId
            packetId = CByte((packetId + 1) And &HFF)
            Array.Copy(data, offset, packet, 8, n)
            net.Write(packet, 0, packet.Length)
            offset += n
            If last Then Exit Do
        Loop
        net.Flush()
    End Sub
End Class

' Builds the token stream of one response.
Public Class TokenWriter
    Public ReadOnly Buf As New MemoryStream()
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub B(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub U32(v As Long)
        B(CInt(v And &HFF)) : B(CInt((v >> 8) And &HFF)) : B(CInt((v >> 16) And &HFF)) : B(CInt((v >> 24) And &HFF))
    End Sub
    Public Sub U64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub Bytes(a As Byte())
        Buf.Write(a, 0, a.Length)
    End Sub
    Public Sub BVarchar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarchar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Function ToArray() As Byte()
        Return Buf.ToArray()
    End Function

    Public Sub EnvChange(kind As Integer, newValue As String, oldValue As String)
        Dim t As New TokenWriter()
        t.B(kind) : t.BVarchar(newValue) : t.BVarchar(oldValue)
        Dim body = t.ToArray()
        B(&HE3) : U16(body.Length) : Bytes(body)
    End Sub

    Public Sub EnvChangeBytes(kind As Integer, newValue As Byte())
        B(&HE3) : U16(3 + newValue.Length) : B(kind) : B(newValue.Length) : Bytes(newValue) : B(0)
    End Sub

    Public Sub LoginAck()
        Dim t As New TokenWriter()
        t.B(1) : t.Bytes({&H74, 0, 0, 4}) : t.BVarchar("Microsoft SQL Server") : t.Bytes({15, 0, 7, &HD0})
        Dim body = t.ToArray()
        B(&HAD) : U16(body.Length) : Bytes(body)
    End Sub

    Public Sub Message(token As Integer, number As Integer, severity As Integer, text As String)
        Dim t As New TokenWriter()
        ' The server name is a fixed string, the procedure name is empty and the line number is
        ' always 1; SQL Server sends its own name, the procedure and the line where the message
        ' arose.
        t.U32(number) : t.B(1) : t.B(severity) : t.UsVarchar(text) : t.BVarchar("VATGEN") : t.BVarchar("") : t.U32(1)
        Dim body = t.ToArray()
        B(token) : U16(body.Length) : Bytes(body)
    End Sub

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token) : U16(status) : U16(curCmd) : U64(count)
    End Sub
End Class
