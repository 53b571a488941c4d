' Stand-in for System.IO.Ports.SerialPort and the thermo-hygro logger at its other end.
' Mono's SerialPort never raises DataReceived and cannot open a pseudo-terminal, and no logger is
' attached here, so on systems other than Windows the .vbproj compiles this class, which the
' compiler takes in place of the framework's. It has only the members Form1 and its designer use.
' The logger sits at the port named by THERMOHYGROLOGGER_PORT (for example COM1); its EEPROM is the
' CSV file named by THERMOHYGROLOGGER_EEPROM, one reading a line: year,month,day,hour,minute,
' temperature,humidity, oldest first.
Imports System.ComponentModel
Imports System.Globalization

Namespace Global.System.IO.Ports

    Public Class SerialPort
        Inherits Component

        Public Property PortName As String = "COM1"
        Public Property BaudRate As Integer = 9600
        Public Property ReadBufferSize As Integer = 4096
        Public Property WriteBufferSize As Integer = 2048

        Public Event DataReceived As SerialDataReceivedEventHandler

        Private ReadOnly inBuffer As New List(Of Byte)
        Private ReadOnly command As New Text.StringBuilder
        Private eepromPath As String
        Private isOpen As Boolean

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Sub Open()
            If isOpen Then Throw New InvalidOperationException("The port is already open.")

            Dim port As String = Environment.GetEnvironmentVariable("THERMOHYGROLOGGER_PORT")
            eepromPath = Environment.GetEnvironmentVariable("THERMOHYGROLOGGER_EEPROM")

            If PortName <> port OrElse eepromPath Is Nothing OrElse Not File.Exists(eepromPath) Then
                Throw New IOException("The port '" & PortName & "' does not exist.")
            End If
            isOpen = True
        End Sub

        Public Sub Close()
            isOpen = False
        End Sub

        Public Sub DiscardInBuffer()
            SyncLock inBuffer
                inBuffer.Clear()
            End SyncLock
        End Sub

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock inBuffer
                    Return inBuffer.Count
                End SyncLock
            End Get
        End Property

        Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            SyncLock inBuffer
                count = Math.Min(count, inBuffer.Count)
                inBuffer.CopyTo(0, buffer, offset, count)
                inBuffer.RemoveRange(0, count)
            End SyncLock
            Return count
        End Function

        ''' <summary>
        ''' Each command ends in CR. The logger answers on a worker thread, as the real port raises
        ''' DataReceived on one.
        ''' </summary>
        Public Sub Write(text As String)
            If Not isOpen Then Throw New InvalidOperationException("The port is closed.")

            For Each c As Char In text
                If c = vbCr Then
                    Dim received As String = command.ToString
                    command.Clear()
                    Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(received))
                Else
                    command.Append(c)
                End If
            Next c
        End Sub

        Private Sub Answer(received As String)
            Dim count As Integer

            Select Case received
                Case "SAR1"
                    count = 144
                Case "SAR2"
                    count = 1008
                Case "SAR3"
                    count = Integer.MaxValue
                Case "ERASE"
                    File.WriteAllText(eepromPath, "")
                    Exit Sub
                Case Else
                    Exit Sub
            End Select

            Dim readings As List(Of String) = File.ReadAllLines(eepromPath).Where(Function(line) line.Trim() <> "").ToList()
            count = Math.Min(count, readings.Count)
            If count = 0 Then Exit Sub

            ' The records arrive one by one at the line's speed, ten bits a byte, each raising
            ' DataReceived. The framework's event arguments cannot be made outside it: none is given.
            For Each line As String In readings.GetRange(readings.Count - count, count)
                SyncLock inBuffer
                    inBuffer.AddRange(Record(line))
                End SyncLock
                RaiseEvent DataReceived(Me, Nothing)
                Threading.Thread.Sleep(8 * 10 * 1000 \ BaudRate)
            Next line
        End Sub

        ''' <summary>
        ''' The logger's 8-byte record: year - 2000, month, day, hour, minute, the temperature's
        ''' whole part with bit 7 set below zero, the humidity's whole part, then the temperature's
        ''' tenths in the high nibble and the humidity's in the low.
        ''' </summary>
        Private Shared Function Record(line As String) As Byte()
            Dim f() As String = line.Split(","c)
            Dim temp As Decimal = Decimal.Parse(f(5), CultureInfo.InvariantCulture)
            Dim hr As Decimal = Decimal.Parse(f(6), CultureInfo.InvariantCulture)
            Dim tempWhole As Integer = CInt(Math.Truncate(Math.Abs(temp)))
            Dim hrWhole As Integer = CInt(Math.Truncate(hr))
            Dim tempTenths As Integer = CInt((Math.Abs(temp) - tempWhole) * 10)
            Dim hrTenths As Integer = CInt((hr - hrWhole) * 10)

            Return New Byte() {CByte(CInt(f(0)) - 2000), CByte(f(1)), CByte(f(2)), CByte(f(3)), CByte(f(4)), _
                               CByte(tempWhole Or If(temp < 0, 128, 0)), CByte(hrWhole), CByte(tempTenths * 16 + hrTenths)}
        End Function
    End Class

End Namespace
