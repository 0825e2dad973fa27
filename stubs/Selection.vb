' Stand-in for AutoCAD's selection by filter (Editor.SelectAll with DXF filter pairs) and its wild-card matching.
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A DXF group code with its value, as in a selection filter.</summary>
    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    ''' <summary>A list of typed values, as a selection filter is built from.</summary>
    Public Class ResultBuffer
        Inherits List(Of TypedValue)
        Implements IDisposable
        Public Function AsArray() As TypedValue()
            Return ToArray()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>Filter pairs that must all hold: 0 class (DXF name), 2 block name of an INSERT, 8 layer,
    ''' 410 layout name ("Model", "Layout1", ...) with wild-cards; 67 0 = model space, 1 = paper space.</summary>
    Public Class SelectionFilter
        Private ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
        Public Function GetFilter() As TypedValue()
            Return Values
        End Function
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly Ids As ObjectId()
        Friend Sub New(ids As IEnumerable(Of ObjectId))
            Me.Ids = ids.ToArray()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Length
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return New SelectedObject(Ids(index))
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return CType(Ids.Clone(), ObjectId())
        End Function
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Partial Public Class Editor
        Public Function SelectAll() As PromptSelectionResult
            Return SelectAll(Nothing)
        End Function
        ''' <summary>Every entity of model space and the layouts (not those inside block definitions,
        ''' nor attributes) that passes the filter; Status Error and no set when none does.</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ids As New List(Of ObjectId)
            For Each btr In Doc.Database.Objects.OfType(Of BlockTableRecord).Where(Function(b) b.IsLayout AndAlso Not b.IsErased)
                ids.AddRange(btr.Cast(Of ObjectId).Where(Function(id) Passes(DirectCast(id.Obj, Entity), filter)))
            Next
            Return New PromptSelectionResult(If(ids.Count = 0, PromptStatus.Error, PromptStatus.OK), If(ids.Count = 0, Nothing, New SelectionSet(ids)))
        End Function

        ''' <summary>The pickfirst selection, shown on the command line by handle (AutoCAD shows its grips).</summary>
        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            Console.Out.WriteLine("Selected: " & String.Join(",", selectedObjects.Select(Function(id) id.Handle.ToString())))
        End Sub
        ''' <summary>The user's selection: the handles of the picked entities on one line (separated by
        ''' spaces or commas), in the order picked; those that fail the filter are left out. Enter, or
        ''' nothing left: Status Error; cancel: Status Cancel.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim ents As List(Of Entity) = Nothing
            Dim a = Ask(If(options.MessageForAdding, "Select objects: "), Function(s)
                                                                             ents = Picked(String.Join(">", s.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)))
                                                                             If ents Is Nothing OrElse ents.Any(Function(e) Not TypeOf e.OwnerObj Is BlockTableRecord OrElse Not DirectCast(e.OwnerObj, BlockTableRecord).IsLayout) Then Return "*Invalid selection*"
                                                                             Return Nothing
                                                                         End Function)
            If a Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Dim ids = If(a = "", New List(Of ObjectId), ents.Where(Function(e) Passes(e, filter)).Select(Function(e) e.ObjectId).Distinct().ToList())
            If a <> "" AndAlso ids.Count < ents.Count Then Console.Out.WriteLine((ents.Count - ids.Count) & " were filtered out.")
            Return New PromptSelectionResult(If(ids.Count = 0, PromptStatus.Error, PromptStatus.OK), If(ids.Count = 0, Nothing, New SelectionSet(ids)))
        End Function

        Private Shared Function Passes(e As Entity, filter As SelectionFilter) As Boolean
            ' *Model_Space is "Model"; *Paper_Space "Layout1", *Paper_Space0 "Layout2", ...
            Dim btr = DirectCast(e.OwnerObj, BlockTableRecord)
            Dim n = btr.Name.Substring(BlockTableRecord.PaperSpace.Length)
            Dim layout = If(btr.Name.Equals(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase), "Model", "Layout" & If(n = "", 1, Val(n) + 2))
            Return filter Is Nothing OrElse filter.GetFilter().All(Function(tv) Passes(e, layout, tv))
        End Function

        Private Shared Function Passes(e As Entity, layout As String, tv As TypedValue) As Boolean
            Select Case tv.TypeCode
                Case 0 : Return Wildcard.Matches(RXClass.GetClass(e.GetType()).DxfName, tv.Value)
                Case 2 : Return TypeOf e Is BlockReference AndAlso Wildcard.Matches(DirectCast(e, BlockReference).Name, tv.Value)
                Case 8 : Return Wildcard.Matches(e.Layer, tv.Value)
                Case 67 : Return CInt(tv.Value) = If(layout = "Model", 0, 1)
                Case 410 : Return Wildcard.Matches(layout, tv.Value)
                Case Else : Throw New Exception(ErrorStatus.InvalidInput, "filter group code " & tv.TypeCode & " is not supported")
            End Select
        End Function
    End Class

    ''' <summary>AutoCAD's wild-card match, ignoring case: * any text, ? any character, # a digit, @ a letter,
    ''' . a character that is neither, [...] one of (a-z ranges, [~...] none of), ` takes the next
    ''' character literally, ~ at the start of a pattern negates it, ',' separates patterns (any may match).</summary>
    Friend Module Wildcard
        Friend Function Matches(value As String, pattern As String) As Boolean
            Dim alternatives As New List(Of String), re As New Text.StringBuilder, negate = False, i = 0
            While i <= pattern.Length
                If i = pattern.Length OrElse pattern(i) = ","c Then
                    alternatives.Add(If(negate, "(?!(?:" & re.ToString() & ")$).*", re.ToString()))
                    re.Clear() : negate = False
                Else
                    Dim c = pattern(i)
                    Dim close = If(c = "["c, pattern.IndexOf("]"c, i + If(i + 1 < pattern.Length AndAlso pattern(i + 1) = "~"c, 3, 2)), -1)
                    If c = "~"c AndAlso re.Length = 0 AndAlso Not negate Then
                        negate = True
                    ElseIf c = "`"c AndAlso i + 1 < pattern.Length Then
                        i += 1 : re.Append(Regex.Escape(pattern(i)))
                    ElseIf close > 0 Then
                        Dim body = pattern.Substring(i + 1, close - i - 1)
                        Dim chars = If(body.StartsWith("~"), body.Substring(1), body).Replace("\", "\\").Replace("[", "\[").Replace("]", "\]").Replace("^", "\^")
                        re.Append("[" & If(body.StartsWith("~"), "^", "") & chars & "]")
                        i = close
                    Else
                        re.Append(If("*?#@.".Contains(c), {".*", ".", "[0-9]", "\p{L}", "[^\p{L}\p{N}]"}("*?#@.".IndexOf(c)), Regex.Escape(c)))
                    End If
                End If
                i += 1
            End While
            Return Regex.IsMatch(value, "^(?:" & String.Join("|", alternatives) & ")$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function
    End Module

End Namespace
