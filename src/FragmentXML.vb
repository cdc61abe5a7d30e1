' Reads one line of XML with XmlTextReader and keeps the element's name and its attributes, so
' callers can look up attribute values by name. The constructor parses at once; Name and Find only
' read what parsing stored. Attributes are kept as name and value pairs in a 1-based Collection,
' and Find and Assign both locate a pair through the linear search in Index.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Xml

Public Class FragmentXML
    Dim myName          As String
    Private Structure Pair
        Dim First       As String
        Dim Second      As String
    End Structure
    ''' <summary>
    ''' Holds Pair values in the order the attributes were read; a repeated name keeps its first
    ''' position but takes the later value.
    ''' </summary>
    Dim myPairs         As New Collection
    Public Sub New(ByRef Line As String)
        Me.myName = ""
        Me.Parse(Line)
    End Sub
    ''' <summary>
    ''' Returns "" for a missing attribute, the same as for one that is present with an empty value.
    ''' </summary>
    Public Function Find(ByRef Name As String) As String
        Dim Index       As Integer = Me.Index(Name)
        If Index = -1 Then Return ""
        Return CType(myPairs.Item(Index), Pair).Second
    End Function
    Public Function Name() As String
        Return myName
    End Function
    Private Sub Assign(ByRef Name As String, ByRef Info As String)
        Dim Index       As Integer = Me.Index(Name)
        Dim Val         As Pair
        If Index = -1 Then
            Val.First = Name
            Val.Second = Info
            Me.myPairs.Add(Val)
            Exit Sub
        End If
        Val = CType(myPairs(Index), Pair)
        Val.Second = Info
        ' Val is a copy of the stored structure, so the changed copy takes its place.
        Me.myPairs.Add(Val, , Index)
        Me.myPairs.Remove(Index + 1)
    End Sub
    Private Function Index(ByRef Name As String) As Integer
        Dim Val         As Pair
        Dim Ind         As Integer = 1
        Dim Max         As Integer = myPairs.Count()
        While Ind <= Max
            Val = CType(myPairs.Item(Ind), Pair)
            ' Option Compare Text makes this match ignore case, so "Group" and "group" are one
            ' name.
            If Val.First = Name Then
                Return Ind
            End If
            Ind = Ind + 1
        End While
        Return -1
    End Function
    Private Sub Parse(ByRef Line As String)
        Dim Reader      As XmlTextReader
        ' Malformed input ends parsing with no error; the name and the pairs read before the
        ' failure are kept.
        Try
            ' The Element context lets the reader take a fragment, such as one empty element with
            ' no XML declaration.
            Reader = New XmlTextReader(Line, XmlNodeType.Element, Nothing)
            While (Reader.Read())
                Select Case (Reader.NodeType)
                    Case XmlNodeType.Element
                        ' Each element read overwrites the name, so the last element on the line
                        ' wins.
                        myName = Reader.Name()
                        If (Reader.HasAttributes) Then
                            While Reader.MoveToNextAttribute()
                                Me.Assign(Reader.Name, Reader.Value)
                            End While
                        End If
                End Select
            End While
            Reader.Close()
        Catch Problem As Exception
        End Try
    End Sub
End Class
