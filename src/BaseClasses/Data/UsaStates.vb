Namespace BaseClasses.Data

    ''' <summary>
    ''' The states of the USA (with the District of Columbia): postal abbreviations and full names.
    ''' </summary>
    <Serializable()> _
    Public Class UsaStates

        ''' <summary>
        ''' Each member's numeric value is used as the column index into States: abbreviation is 0,
        ''' the abbreviation column, and full_name is 1, the name column, so the order must match
        ''' the table.
        ''' </summary>
        Public Enum usstate_search_type
            abbreviation
            full_name
        End Enum

        ''' <summary>
        ''' Indexes the States columns the same way as usstate_search_type, choosing which column
        ''' the results come from.
        ''' </summary>
        Public Enum usstate_return_type
            abbreviation
            full_name
        End Enum

        ''' <summary>
        ''' One row per state with the abbreviation in column 0 and the full name in column 1; every
        ''' abbreviation and every name appears once.
        ''' </summary>
        Private Shared ReadOnly States As String(,) = { _
            {"AL", "Alabama"}, {"AK", "Alaska"}, {"AZ", "Arizona"}, {"AR", "Arkansas"}, _
            {"CA", "California"}, {"CO", "Colorado"}, {"CT", "Connecticut"}, {"DE", "Delaware"}, _
            {"DC", "District of Columbia"}, {"FL", "Florida"}, {"GA", "Georgia"}, {"HI", "Hawaii"}, _
            {"ID", "Idaho"}, {"IL", "Illinois"}, {"IN", "Indiana"}, {"IA", "Iowa"}, _
            {"KS", "Kansas"}, {"KY", "Kentucky"}, {"LA", "Louisiana"}, {"ME", "Maine"}, _
            {"MD", "Maryland"}, {"MA", "Massachusetts"}, {"MI", "Michigan"}, {"MN", "Minnesota"}, _
            {"MS", "Mississippi"}, {"MO", "Missouri"}, {"MT", "Montana"}, {"NE", "Nebraska"}, _
            {"NV", "Nevada"}, {"NH", "New Hampshire"}, {"NJ", "New Jersey"}, {"NM", "New Mexico"}, _
            {"NY", "New York"}, {"NC", "North Carolina"}, {"ND", "North Dakota"}, {"OH", "Ohio"}, _
            {"OK", "Oklahoma"}, {"OR", "Oregon"}, {"PA", "Pennsylvania"}, {"RI", "Rhode Island"}, _
            {"SC", "South Carolina"}, {"SD", "South Dakota"}, {"TN", "Tennessee"}, {"TX", "Texas"}, _
            {"UT", "Utah"}, {"VT", "Vermont"}, {"VA", "Virginia"}, {"WA", "Washington"}, _
            {"WV", "West Virginia"}, {"WI", "Wisconsin"}, {"WY", "Wyoming"}}

        Public Sub New()
        End Sub

        ''' <summary>Every state, as abbreviations or full names.</summary>
        Public Function GetStateList(ByVal returnType As usstate_return_type) As String()
            ' GetLength(0) counts rows, so the result has one slot per state, in table order.
            Dim n As Integer = States.GetLength(0)
            Dim result(n - 1) As String
            For i As Integer = 0 To n - 1
                ' For example, full_name gives column 1, so row 0 yields "Alabama".
                result(i) = States(i, CInt(returnType))
            Next
            Return result
        End Function

        ''' <summary>
        ''' The states whose abbreviation or full name (by searchType) equals s, ignoring case.
        ''' </summary>
        Public Function GetStateList(ByVal s As String, ByVal searchType As usstate_search_type, ByVal returnType As usstate_return_type) As String()
            ' A Nothing search string skips the loop and yields an empty array, not Nothing.
            Dim found As New List(Of String)
            If s IsNot Nothing Then
                ' Trimming lets " ca " match "CA".
                s = s.Trim()
                For i As Integer = 0 To States.GetLength(0) - 1
                    ' The whole value must match, so "new" finds nothing; because each value is
                    ' unique, at most one row matches.
                    If String.Equals(States(i, CInt(searchType)), s, StringComparison.OrdinalIgnoreCase) Then
                        found.Add(States(i, CInt(returnType)))
                    End If
                Next
            End If
            ' For example, "ca" searched as abbreviation and returned as full_name gives
            ' {"California"}.
            Return found.ToArray()
        End Function

    End Class

End Namespace
