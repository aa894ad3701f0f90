' Orders query results by an approximate distance between each row's latitude and longitude
' columns and a destination point, writing the distance expression straight into the ORDER BY SQL.
' The constructor stores the two columns through the base class in a fixed order, latitude then
' longitude, and locks the list; ToSql, Clone and SerializeToXml read them back at positions 0 and
' 1. Serialization writes the destination, direction and columns to XML, and both it and
' DeSerializeFromXml substitute the page's current geolocation for the destination when that
' lookup succeeds.
Imports System.Xml

Namespace BaseClasses.Data

    <Serializable()> _
    Public Class GeoOrderBy
        Inherits OrderBy

        ''' <summary>
        ''' Element names for the destination and direction in the XML written by SerializeToXml and
        ''' read by DeSerializeFromXml.
        ''' </summary>
        Public Const IML_TAG_DEST_LAT As String = "DestLat"
        Public Const IML_TAG_DEST_LON As String = "DestLon"
        Public Const IML_TAG_ORDER_DIR As String = "OrderDir"

        Private destLatitude As Double
        Private destLongitude As Double
        ''' <summary>
        ''' Direction used in the SQL, kept apart from the items so Reverse can flip it.
        ''' </summary>
        Private orderDirection As OrderByItem.OrderDir

        Public Sub New(ByVal latitudeColumm As BaseColumn, ByVal longitudeColumn As BaseColumn, ByVal destLatitude As Double, ByVal destLongitude As Double, ByVal orderDirection As OrderByItem.OrderDir)


            MyBase.New(False, False)

            ' Calls the base AddColumn directly, bypassing the overrides below that throw, so
            ' exactly these two items exist, in latitude-then-longitude order.
            MyBase.AddColumn(latitudeColumm, orderDirection)
            MyBase.AddColumn(longitudeColumn, orderDirection)

            Me.orderDirection = orderDirection
            Me.destLatitude = destLatitude
            Me.destLongitude = destLongitude

            MyBase.IsReadOnly = True

        End Sub

        ''' <summary>
        ''' Flips only the stored direction; the two items keep the direction they were created
        ''' with, while ToSql and Clone use the stored one.
        ''' </summary>
        Public Overrides Sub Reverse()
            If orderDirection = OrderByItem.OrderDir.Asc Then
                orderDirection = OrderByItem.OrderDir.Desc
            ElseIf orderDirection = OrderByItem.OrderDir.Desc Then
                orderDirection = OrderByItem.OrderDir.Asc
            End If
        End Sub

        ''' <summary>
        ''' Every add overload throws, keeping the two-item layout that ToSql, Clone and
        ''' SerializeToXml depend on.
        ''' </summary>
        Public Overrides Sub AddColumn(ByVal col As BaseColumn, ByVal orderDirection As OrderByItem.OrderDir)
            Throw New Exception("AddColumn not supported for GeoOrderBy.")
        End Sub

        Public Overrides Sub Add(ByVal col As BaseColumn, ByVal orderDirection As OrderByItem.OrderDir)
            Throw New Exception("Add not supported for GeoOrderBy.")
        End Sub

        Public Overrides Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As OrderByItem.OrderDir)
            Throw New Exception("AddColumn not supported for GeoOrderBy.")
        End Sub

        Public Overrides Sub Add(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As OrderByItem.OrderDir)
            Throw New Exception("Add not supported for GeoOrderBy.")
        End Sub

        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As String

            Dim latitudeItem As OrderByItem = CType(orderColumns(0), OrderByItem)
            Dim longitudeItem As OrderByItem = CType(orderColumns(1), OrderByItem)

            Dim latColName As String = generationArgs.Encoder.Encode(latitudeItem.Column, latitudeItem.AliasInfo, SqlBuilderColumnOperation.OperationType.None, generationArgs.Adapter)

            Dim longColName As String = generationArgs.Encoder.Encode(longitudeItem.Column, longitudeItem.AliasInfo, SqlBuilderColumnOperation.OperationType.None, generationArgs.Adapter)
            Dim ConvertToMiles As Double = 111.19492664455873

            Dim sql As String
            ' Access gets Sqr and ^, other adapters get SQRT and POWER. Both compute sqrt(((lon −
            ' destLon) · cos((destLat + lat) · 0.00873))² + (lat − destLat)²) multiplied by
            ' ConvertToMiles, followed by the direction keyword.
            If generationArgs.Adapter.AdapterMetaData.AdapterType = SqlProvider.AdapterMetaData.SQLAdapterType.Access Then
                ' Replace turns a comma decimal separator into a point, so under a culture that
                ' writes 52,5 the SQL still receives 52.5.
                sql = String.Format("Sqr((({0} - {1}) * Cos(({2} + {3})* 0.00873))^2 + ({4} - {5})^2) * {6} {7}", longColName, destLongitude.ToString().Replace(",", "."), destLatitude.ToString().Replace(",", "."), latColName, latColName, destLatitude.ToString().Replace(",", "."), ConvertToMiles.ToString().Replace(",", "."), orderDirection.ToString())
            Else
                sql = String.Format("(SQRT(POWER(({0} - {1}) * COS(({2} + {3})* 0.00873),2) + POWER({4} - {5},2)) * {6}) {7}", longColName, destLongitude.ToString().Replace(",", "."), destLatitude.ToString().Replace(",", "."), latColName, latColName, destLatitude.ToString().Replace(",", "."), ConvertToMiles.ToString().Replace(",", "."), orderDirection.ToString())
            End If


            Return sql

        End Function

        Protected Friend Overrides Function Resolve(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As BaseSqlBuilder
            Return Me
        End Function

        Public Overrides Function Clone() As Object
            Dim latitudeItem As OrderByItem = CType(orderColumns(0), OrderByItem)
            Dim longitudeItem As OrderByItem = CType(orderColumns(1), OrderByItem)
            ' Builds a fresh instance from the stored columns with the current direction,
            ' including one flipped by Reverse.
            Dim OrderBy As New GeoOrderBy(latitudeItem.Column, longitudeItem.Column, Me.destLatitude, Me.destLongitude, Me.orderDirection)

            Return OrderBy
        End Function

        Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
            Dim GeoElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            GeoElement.SetAttribute(IML_ATTRIBUTE_SELECT_TYPE, SELECT_TYPE_ORDER_BY_COLUMNS)

            Dim DestLatElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_DEST_LAT, Me.destLatitude)
            Dim DestLonElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_DEST_LON, Me.destLongitude)
            Dim DirectionElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_ORDER_DIR, Me.orderDirection.ToString())

            Dim OrderElement As XmlElement = XmlDataObjectDefinition.SerializeOrderColumnsToXmlElement(CType(Me.orderColumns.ToArray(GetType(OrderByItem)), OrderByItem()))

            Dim ogDestLatitude As Decimal = -62222
            Dim ogDestLongitude As Decimal = -62222
            ' The stored destination is written first, and inside the Try both elements are
            ' rebuilt from the page geolocation. If a lookup throws, the exception is swallowed
            ' and the elements built so far are kept, so the latitude may already be replaced
            ' while the longitude is not.
            Try
                If Not IsNothing(DestLatElement.Value) Then
                    ogDestLatitude = NumberParser.ParseDecimal(DestLatElement.Value)
                End If
                ogDestLatitude = BaseClasses.Web.UI.BasePage.GetGeolocationLatitude()
                DestLatElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_DEST_LAT, ogDestLatitude.ToString)
                If Not IsNothing(DestLonElement.Value) Then
                    ogDestLongitude = NumberParser.ParseDecimal(DestLonElement.Value)
                End If
                ogDestLongitude = BaseClasses.Web.UI.BasePage.GetGeolocationLongitude
                DestLonElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_DEST_LON, ogDestLongitude.ToString)
            Catch ex As Exception

            End Try


            ' Child order is destination latitude, destination longitude, direction, then the
            ' order columns.
            GeoElement.AppendChild(DestLatElement)
            GeoElement.AppendChild(DestLonElement)
            GeoElement.AppendChild(DirectionElement)
            GeoElement.AppendChild(OrderElement)

            Return GeoElement
        End Function


        ''' <summary>
        ''' Reads the destination and direction from the tags written by SerializeToXml, matching
        ''' the direction case-insensitively. Returns Nothing unless exactly two order columns are
        ''' present, and takes the first as latitude and the second as longitude.
        ''' </summary>
        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As GeoOrderBy

            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim destLat As Double = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_DEST_LAT)
            Dim destLon As Double = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_DEST_LON)
            Dim orderDir As OrderByItem.OrderDir = [Enum].Parse(GetType(OrderByItem.OrderDir), XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_ORDER_DIR), True)
            Dim orderByItems As OrderByItem() = XmlDataObjectDefinition.DeserializeOrderColumnsFromXmlElement(myElement.Item("OrdCols"))
            If orderByItems.Length <> 2 Then Return Nothing
            Dim latColumn As BaseColumn = orderByItems(0).Column
            Dim longColumn As BaseColumn = orderByItems(1).Column
            ' The page geolocation replaces the stored destination when both lookups succeed; if
            ' the first throws the stored values stay, and if only the second throws the latitude
            ' is already replaced.
            Try
                destLat = Convert.ToDouble(BaseClasses.Web.UI.BasePage.GetGeolocationLatitude())
                destLon = Convert.ToDouble(BaseClasses.Web.UI.BasePage.GetGeolocationLongitude())
            Catch ex As Exception

            End Try

            Dim GeoOrder As New GeoOrderBy(latColumn, longColumn, destLat, destLon, orderDir)

            Return GeoOrder
        End Function

    End Class
End Namespace
