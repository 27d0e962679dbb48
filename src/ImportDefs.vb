' Keeps a list of namespace imports and "name=target" aliases, and uses them to turn full type
' names into shorter forms, or back again through ExpandAlias. Entries arrive one at a time
' through Add or as vbCrLf-separated text, and AsString writes them out in that same shape so one
' instance can be merged into another. UseAlias builds a reverse lookup from alias target to alias
' name on first need, and any change to the aliases drops it.
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.Dynamic
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace FendaLin.Basic
Public Class ImportDefs

    Private imps_ As New List(Of String)
    Private aliases_ As New List(Of String)
    ''' <summary>
    ''' Holds alias target to alias name, case-insensitively; Nothing means UseAlias must rebuild it
    ''' from aliases_.
    ''' </summary>
    Private revaliases_ As Dictionary(Of String, String)

    Public ReadOnly Property Aliases As List(Of String)
        Get
            Return Me.aliases_
        End Get
    End Property

    Public ReadOnly Property Imps As List(Of String)
        Get
            Return Me.imps_
        End Get
    End Property

    Public Sub New(Optional ByVal [Imports] As String = "", Optional ByVal AddDefault As Boolean = False)
        AddMultiple([Imports])
        If AddDefault Then
            Me.AddDefault()
        End If
    End Sub

    ''' <summary>
    ''' Each import gets "." and the suffix appended, and the empty default import becomes the bare
    ''' suffix. Aliases are not carried over.
    ''' </summary>
    Public Sub New(ByVal importdefs As ImportDefs, ByVal suffix As String)
        Dim i As Integer
        For i = 0 To importdefs.imps_.Count - 1
            If String.IsNullOrEmpty(importdefs.imps_(i)) Then
                Add(suffix)
            Else
                Add(importdefs.imps_(i) & "." & suffix)
            End If
        Next
    End Sub

    Private Sub AddMultiple(ByVal [Imports] As String)
        If Not String.IsNullOrEmpty([Imports]) Then
            Dim import() As String = Split([Imports], vbCrLf)
            If import.Length > 0 Then
                For Each i As String In import
                    Add(i)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empty input is ignored, so the empty default import can only come in through AddDefault.
    ''' </summary>
    Public Sub Add(ByVal import As String)
        If Not String.IsNullOrEmpty(import) Then
            'If a new import is not not a closely equivilant of an existing import
            If IsAnAlias(import) Then
                If Not aliases_.Contains(import) Then
                    aliases_.Add(import)
                    revaliases_ = Nothing
                End If
            ElseIf Not Me.Imps.Exists(Function(value As String) String.Compare(value, import, True) = 0) AndAlso Not imps_.Contains(import) Then
                imps_.Add(import)
            End If
        End If
    End Sub

    Public Sub Add(ByVal importdefs As ImportDefs)
        ' AsString ends each entry with vbCrLf, and AddMultiple splits back on vbCrLf, so
        ' these line endings must agree. The empty default import is skipped, so it is not copied.
        AddMultiple(importdefs.AsString())
        revaliases_ = Nothing
    End Sub

    ''' <summary>
    ''' Bypasses Add, which drops empty strings, and is not checked for duplicates.
    ''' </summary>
    Public Sub AddDefault()
        imps_.Add("")
    End Sub

    Public Sub Clear()
        imps_.Clear()
        aliases_.Clear()
        revaliases_ = Nothing
    End Sub

    ''' <summary>
    ''' Every non-empty import that prefixes the name plus a dot is stripped, and the shortest
    ''' remainder wins unless the callback calls it a COM type. Aliases are tried only when no
    ''' import shortened the name. Null or empty names come back as given.
    ''' </summary>
    Public Function UseAlias(ByVal comcallback As ICOMCallback, ByVal name As String) As String
        Dim lname As String
        Dim iname As String
        Dim i As Integer
        If String.IsNullOrEmpty(name) Then
            lname = name
        Else
            iname = name
            For Each import As String In imps_
                If Not String.IsNullOrEmpty(import) AndAlso _
                    String.Compare(Left(name, import.Length + 1), import & ".", True) = 0 Then
                    lname = Mid(name, import.Length + 2)
                    If Not String.IsNullOrEmpty(lname) AndAlso _
                        lname.Length < iname.Length AndAlso Not comcallback.IsComType(lname) Then
                        iname = lname
                    End If
                End If
            Next
            If iname.Length < name.Length Then
                lname = iname
            Else
                If revaliases_ Is Nothing Then
                    revaliases_ = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each alias_ As String In aliases_
                        Dim both() As String = Split(alias_, "=")
                        ' Entries without "=" are skipped, and for a repeated target the first
                        ' alias wins.
                        If UBound(both) >= 1 And Not revaliases_.ContainsKey(both(1)) Then
                            revaliases_.Add(both(1), both(0))
                        End If
                    Next
                End If
                ' With alias "Col=System.Collections.Generic" and name
                ' "System.Collections.Generic.List`1", the whole name fails, then i moves to the
                ' last dot, "System.Collections.Generic" matches, and the result is "Col.List`1".
                Dim nextname As String = name
                i = Len(name) + 1
                Do
                    nextname = Left(nextname, i - 1)
                    Dim actualname As String = Nothing
                    If revaliases_.TryGetValue(nextname, actualname) Then
                        name = actualname + Mid(name, i)
                        Exit Do
                    End If
                    ' With no dot left, InStrRev returns 0 and the name comes back unchanged.
                    i = InStrRev(nextname, ".", i - 1)
                Loop While i <> 0
                lname = name
            End If
        End If
        Return lname
    End Function

    ''' <summary>
    ''' The reverse of UseAlias: a name that is an alias, or starts with one and a dot, gets the
    ''' alias's target in its place. With alias "Col=System.Collections.Generic", "Col.List`1" gives
    ''' "System.Collections.Generic.List`1". Other names come back unchanged.
    ''' </summary>
    Public Function ExpandAlias(ByVal name As String) As String
        For Each alias_ As String In aliases_
            ' The limit of 2 keeps any later "=" inside the target.
            Dim both() As String = Split(alias_, "=", 2)
            If String.Compare(name, both(0), True) = 0 OrElse name.StartsWith(both(0) & ".", StringComparison.OrdinalIgnoreCase) Then
                Return both(1) & Mid(name, Len(both(0)) + 1)
            End If
        Next
        Return name
    End Function

    Public Overrides Function ToString() As String
        Return AsString("Imports ")
    End Function

    ''' <summary>
    ''' Imports come before aliases, and each non-empty entry gets the prefix and a trailing vbCrLf.
    ''' </summary>
    Private Function AsString(Optional ByVal prefix As String = Nothing) As String
        Dim sb As New Text.StringBuilder
        Dim s As String
        Dim l As List(Of String)
        For Each l In {imps_, aliases_}
            For Each s In l
                If Not String.IsNullOrEmpty(s) Then
                    sb.Append(prefix & s).Append(vbCrLf)
                End If
            Next
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' "Col=System.Collections.Generic" counts as an alias, while any text with "[" counts as an
    ''' import even if it has "=".
    ''' </summary>
    Private Shared Function IsAnAlias(ByVal import As String) As Boolean
        Return InStr(import, "=") <> 0 AndAlso InStr(import, "[") = 0
    End Function

End Class

End Namespace
