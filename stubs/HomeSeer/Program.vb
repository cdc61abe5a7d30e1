' A stand-in for the HomeSeer server, which can't be had here. It listens on 127.0.0.1 at port 6982,
' or at the port given as its one argument, and serves one client after another: an Item line for
' each voice command in Commands.txt (Group|Command a line), then a Response line for each line the
' client sends.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module Program
    Dim myCommands As String()()

    Sub Main(Args As String())
        myCommands = File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "Commands.txt")).
            Where(Function(Line) Line.Contains("|"c)).Select(Function(Line) Line.Split("|"c)).ToArray()
        Dim Port = If(Args.Length = 1, CInt(Args(0)), 6982)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("HomeSeer stand-in listening on 127.0.0.1:" & Port)
        While True
            Using Client As TcpClient = Listener.AcceptTcpClient(), Connection As NetworkStream = Client.GetStream(),
                  Reader As New StreamReader(Connection), Writer As New StreamWriter(Connection) With {.AutoFlush = True}
                Try
                    For Each Entry In myCommands
                        Writer.WriteLine(<Item Group=<%= Entry(0) %> VR=<%= Entry(1) %>/>)
                    Next
                    Dim Line = Reader.ReadLine()
                    While Line IsNot Nothing
                        Dim Answer = <Response Status=<%= Respond(Line) %>/>
                        Writer.WriteLine(Answer)
                        Console.WriteLine(Answer)
                        Line = Reader.ReadLine()
                    End While
                Catch Problem As IOException
                End Try
            End Using
        End While
    End Sub

    ''' <summary>Carries out a Request whose VR is a known command, case-insensitively.</summary>
    Function Respond(Line As String) As String
        Dim Request As XElement
        Try
            Request = XElement.Parse(Line)
        Catch Problem As Xml.XmlException
            Return "Not a request"
        End Try
        If Request.Name <> "Request" Then Return "Not a request"
        Dim Known = myCommands.FirstOrDefault(Function(Entry) String.Equals(Entry(1), Request.@VR, StringComparison.OrdinalIgnoreCase))
        If Known Is Nothing Then Return "Unknown command: " & Request.@VR
        Return "Done: " & Known(1)
    End Function
End Module
