#Region "Imports statements"

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Web.UI.WebControls

#End Region

Namespace BaseClasses.Utils

    '-----------------------------------------------------------------------
    '<summary>
    '  Provides an implementation of IComparer to sort listitems by text 
    '  or by value, culture-aware, ignore case.
    '</summary>
    '<example>
    '  This Sample shows how to use the ListItemComparer class.
    '  <code>
    '    Dim li1 As New ListItem("Orange", "1")
    '    Dim li2 As New ListItem("Apple", "2") 
    '    Dim comparer as ListItemComparer = New ListItemComparer(True, ListItemComparer.SortBy.Text)
    '    Dim iCompResult As Integer = comparer.Compare(li1, li2)
    ' </code>
    '  iCompResult is positive one (1) because "Orange" is higher
    '  than "Apple" (ascending).
    '  If comparer = New ListItemComparer(False, ListItemComparer.SortBy.Text) then
    '  iCompResult = -1.
    ' </example>
    Public Class ListItemComparer
        Implements IComparer(Of ListItem)

        ''' <summary>
        ''' Every constructor sets these fields, so the initializer here never decides the sort
        ''' order.
        ''' </summary>
        Private _IsAscending As Boolean = True
        Private _SortBy As SortBy
        Private _Culture As CultureInfo
        Private _ignoreCase As Boolean

        ''' <summary>
        ''' Uses the current UI culture captured at construction time, with case ignored.
        ''' </summary>
        Public Sub New(ByVal bAscending As Boolean, ByVal sortby As SortBy)

            ' Set type of Sort
            _IsAscending = bAscending

            ' Set type of comparison (Text or Value)
            _SortBy = sortby

            ' Set default culture
            _Culture = CultureInfo.CurrentUICulture

            ' Set default IgnoreCase
            _ignoreCase = True

        End Sub

        Public Sub New(ByVal bAscending As Boolean, ByVal sortby As SortBy, ByVal culture As CultureInfo)
            ' Set type of Sort
            _IsAscending = bAscending

            ' Set type of comparison (Text or Value)
            _SortBy = sortby

            ' Set culture information
            _Culture = culture

            ' Set default IgnoreCase
            _ignoreCase = True

        End Sub

        Public Sub New(ByVal bAscending As Boolean, ByVal sortby As SortBy, ByVal culture As CultureInfo, ByVal ignoreCase As Boolean)
            ' Set type of Sort
            _IsAscending = bAscending

            ' Set type of comparison (Text or Value)
            _SortBy = sortby

            ' Set culture information
            _Culture = culture

            ' Set IgnoreCase
            _ignoreCase = ignoreCase

        End Sub

        '-----------------------------------------------------------------------
        '<summary>
        ' Implementation of IComparer's Compare method.  It either sorts
        '  by Text or Value, dependending on the constructor that is called.
        '</summary>

        Public Function Compare(ByVal x As ListItem, ByVal y As ListItem) As Integer Implements IComparer(Of ListItem).Compare

            ' Check for nothing since this is all user controllable
            If (x Is Nothing) OrElse (y Is Nothing) Then
                ' A null on either side compares equal to every item, so nulls get no fixed
                ' position in a sorted list.
                Return 0
            End If

            ' Compare the item (x or y) based on the constructor called (text or value, etc.)
            If _SortBy = SortBy.Text Then
                If _IsAscending Then
                    ' For example, "Orange" against "Apple" gives a positive result, so "Apple"
                    ' sorts first.
                    Return [String].Compare(x.Text, y.Text, _ignoreCase, _Culture)
                Else
                    ' Descending negates the same culture-aware comparison, so "Orange" against
                    ' "Apple" becomes negative.
                    Return -[String].Compare(x.Text, y.Text, _ignoreCase, _Culture)
                End If
            Else
                If _IsAscending Then
                    ' Values are compared as text, not numbers, so "10" sorts before "9".
                    Return [String].Compare(x.Value, y.Value, _ignoreCase, _Culture)
                Else
                    Return -[String].Compare(x.Value, y.Value, _ignoreCase, _Culture)
                End If
            End If
        End Function 'Compare

        '-----------------------------------------------------------------------
        '<summary>
        '  This determines if we are sorting by Text or Value.
        '</summary>

        Public Enum SortBy

            ''' <summary>
            ''' Compare treats any value other than Text as Value.
            ''' </summary>
            Text = 0
            Value = 1

        End Enum '_SortBy

    End Class 'ListItemComparer
End Namespace
