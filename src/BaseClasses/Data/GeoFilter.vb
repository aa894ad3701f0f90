' Filters rows to a rectangle of latitude and longitude around a destination point, built once in
' the constructor as a CompoundFilter of four column comparisons joined by AND. SQL generation and
' XML serialization are delegated to that compound filter, and the filter reports itself as
' already resolved and valid for any table.
Namespace BaseClasses.Data

    <Serializable()> _
    Public Class GeoFilter
        Inherits BaseFilter

        Private boundingFilter As CompoundFilter

        Public Sub New(ByVal latitudeColumm As BaseColumn, ByVal longitudeColumn As BaseColumn, ByVal destLatitude As Double, ByVal destLongitude As Double, ByVal radius As Double)

            MyBase.New()
            'radius is in kilometers

            Dim RadiusEarth As Double = 6371 '   # For Miles use 3959.0; Kilometers 6371.0

            Dim Dtor As Double = Math.PI / 180

            Dim RadToDeg As Double = 180 / Math.PI

            ' Degree offsets from a radius in kilometres: the latitude offset is radius / 6371 ×
            ' 180/π, and the longitude offset is further divided by cos(latitude). For radius 10
            ' at latitude 60 that gives about 0.0899 and 0.1799 degrees.
            Dim minLongitudeAsString As Double = destLongitude + (radius / (RadiusEarth * Math.Cos((destLatitude * Dtor)))) * RadToDeg
            Dim maxLongitudeAsString As Double = destLongitude - (radius / (RadiusEarth * Math.Cos((destLatitude * Dtor)))) * RadToDeg
            Dim minLatitudeAsString As Double = destLatitude + (radius / RadiusEarth) * RadToDeg
            Dim maxLatitudeAsString As Double = destLatitude - (radius / RadiusEarth) * RadToDeg

            Me.boundingFilter = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)

            ' The value named min is the destination plus the offset and is used with <=, and the
            ' max value is the destination minus the offset, used with >=, so each column must lie
            ' within the offset on either side. The first pair bounds the longitude column, the
            ' second the latitude column.
            Dim leastLat As New ColumnValueFilter(longitudeColumn, minLongitudeAsString.ToString(), ComparisonOperator.Less_Than_Or_Equal, False)
            Dim greatestLat As New ColumnValueFilter(longitudeColumn, maxLongitudeAsString.ToString(), ComparisonOperator.Greater_Than_Or_Equal, False)

            Dim leastLon As New ColumnValueFilter(latitudeColumm, minLatitudeAsString.ToString(), ComparisonOperator.Less_Than_Or_Equal, False)
            Dim greatestLon As New ColumnValueFilter(latitudeColumm, maxLatitudeAsString.ToString(), ComparisonOperator.Greater_Than_Or_Equal, False)

            Me.boundingFilter.AddFilter(leastLat)
            Me.boundingFilter.AddFilter(greatestLat)
            Me.boundingFilter.AddFilter(leastLon)
            Me.boundingFilter.AddFilter(greatestLon)


        End Sub

        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            Return boundingFilter.ToSql(generationArgs, joinList)
        End Function


        ''' <summary>
        ''' The bounding filter is complete after the constructor, so Resolve returns this same
        ''' instance.
        ''' </summary>
        Protected Friend Overrides Function Resolve() As BaseFilter
            Return Me
        End Function

        Protected Friend Overrides Function IsResolved() As Boolean
            Return True
        End Function

        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            Return True
        End Function

        Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
            Return Me.boundingFilter.SerializeToXml(name)
        End Function

        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)

        End Sub

    End Class
End Namespace
