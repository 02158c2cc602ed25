Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Namespace Global.OTCLIP

    ''' <summary>
    ''' Listens to the barcode scanner on a serial port. Each scan is one line "VIN;MTC" ended by CR
    ''' or LF; a line that holds both raises BarCodeInfo, on the listener's own thread.
    ''' </summary>
    Public Class BarCodeListener

        Public Event BarCodeInfo(ByVal VIN As String, ByVal MTC As String)

        Private m_COMPort As String = ""
        Private m_Port As SerialPort

        ''' <summary>
        ''' A port name opens that port and listens; empty, or a port that can't be opened, leaves
        ''' the listener closed. Setting it closes the port listened to before.
        ''' </summary>
        Public Property COMPort() As String
            Get
                Return m_COMPort
            End Get
            Set(ByVal value As String)
                m_COMPort = value
                If m_Port IsNot Nothing Then
                    m_Port.Close()
                    m_Port = Nothing
                End If
                If value = "" Then Return

                Dim port As New SerialPort(value)
                ' Mono never raises DataReceived: a background thread reads instead.
                port.ReadTimeout = 200
                Try
                    port.Open()
                Catch ex As Exception
                    Return
                End Try
                m_Port = port
                Dim reader As New Thread(AddressOf readLines)
                reader.IsBackground = True
                reader.Start(port)
            End Set
        End Property

        Private Sub readLines(ByVal state As Object)
            Dim port As SerialPort = CType(state, SerialPort)
            Dim line As New StringBuilder
            While port.IsOpen
                Dim c As Integer
                Try
                    c = port.ReadChar()
                Catch ex As TimeoutException
                    Continue While
                Catch ex As Exception
                    ' The port was closed.
                    Return
                End Try
                If c = 13 Or c = 10 Then
                    readBarCode(line.ToString())
                    line.Clear()
                Else
                    line.Append(ChrW(c))
                End If
            End While
        End Sub

        Private Sub readBarCode(ByVal line As String)
            Dim fields() As String = line.Split(";"c)
            If fields.Length = 2 AndAlso fields(0).Trim() <> "" AndAlso fields(1).Trim() <> "" Then
                RaiseEvent BarCodeInfo(fields(0).Trim(), fields(1).Trim())
            End If
        End Sub
    End Class
End Namespace
