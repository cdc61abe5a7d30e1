' A stand-in for MediaPortal, the host program that loads the plug-in and can't be had here: its
' settings file, kept as <profile><section name="…"><entry name="…">value</entry></section></profile>.
Imports System.IO

Namespace Profile
    Public Class Settings
        ReadOnly myFile As String
        Public Sub New(file As String)
            myFile = file
        End Sub
        ''' <summary>"" for a missing entry.</summary>
        Public Function GetValue(section As String, entry As String) As String
            Return GetValueAsString(section, entry, "")
        End Function
        Public Function GetValueAsString(section As String, entry As String, defaultValue As String) As String
            Return If(Find(Read(), section, entry)?.Value, defaultValue)
        End Function
        ''' <summary>The default for a missing entry and for one that is not a number.</summary>
        Public Function GetValueAsInt(section As String, entry As String, defaultValue As Integer) As Integer
            Dim Value As Integer
            Return If(Integer.TryParse(GetValue(section, entry), Value), Value, defaultValue)
        End Function
        ''' <summary>
        ''' Writes the file at once, making it where there is none. A whole new file takes the old
        ''' one's place, so that a reader on the plug-in's listener thread never meets half a file.
        ''' </summary>
        Public Sub SetValue(section As String, entry As String, value As Object)
            Dim Document = Read()
            Find(Document, section, entry)?.Remove()
            Dim Part = Document.Root.Elements("section").FirstOrDefault(Function(E) E.@name = section)
            If Part Is Nothing Then
                Part = <section name=<%= section %>/>
                Document.Root.Add(Part)
            End If
            Part.Add(<entry name=<%= entry %>><%= value %></entry>)
            Document.Save(myFile & ".new")
            File.Move(myFile & ".new", myFile, True)
        End Sub
        Function Read() As XDocument
            Return If(File.Exists(myFile), XDocument.Load(myFile), New XDocument(<profile/>))
        End Function
        Shared Function Find(Document As XDocument, section As String, entry As String) As XElement
            Return Document.Root.Elements("section").Where(Function(E) E.@name = section).
                Elements("entry").FirstOrDefault(Function(E) E.@name = entry)
        End Function
    End Class
End Namespace
