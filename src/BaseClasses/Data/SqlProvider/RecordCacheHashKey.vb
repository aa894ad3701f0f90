' Builds a cache key for a record from its id (or a virtual id), its type and two flags, and bases
' equality and hashing on one string built from those parts. Every property setter clears a cached
' copy of that string, so ToString rebuilds it lazily on its next call. Equals and GetHashCode
' both go through ToString, so keys with equal strings hash alike. The cached string is not
' serialized, so a deserialized key starts without one and rebuilds it on first use.
Imports System.Text

Namespace BaseClasses.Data.SqlProvider
    <Serializable()> _
    Public Class RecordCacheHashKey
        Implements ICloneable

        ''' <summary>
        ''' When set, RecordId takes precedence over VirtualId in the key string; see ToString.
        ''' </summary>
        Public Property RecordId() As KeyValue
            Get
                Return _RecordId
            End Get
            Set(ByVal value As KeyValue)
                _RecordId = value
                OnPropertyChanged()
            End Set
        End Property
        Private _RecordId As KeyValue

        Public Property RecordType() As Type
            Get
                Return _RecordType
            End Get
            Set(ByVal value As Type)
                _RecordType = value
                OnPropertyChanged()
            End Set
        End Property
        Private _RecordType As Type

        Public Property IsWritable() As Boolean
            Get
                Return _IsWritable
            End Get
            Set(ByVal value As Boolean)
                _IsWritable = value
                OnPropertyChanged()
            End Set
        End Property

        Private _IsWritable As Boolean

        Public Property IsKeyless() As Boolean
            Get
                Return _IsKeyless
            End Get
            Set(ByVal value As Boolean)
                _IsKeyless = value
                OnPropertyChanged()
            End Set
        End Property
        Private _IsKeyless As Boolean

        Public Property VirtualId() As String
            Get
                Return _VirtualId
            End Get
            Set(ByVal value As String)
                _VirtualId = value
                OnPropertyChanged()
            End Set
        End Property
        Private _VirtualId As String


        ''' <summary>
        ''' Leaves every property at its default, so callers set at least RecordType before using
        ''' the key.
        ''' </summary>
        Public Sub New()
            _CachedToStringValue = Nothing
        End Sub

        ''' <summary>
        ''' Setting through the properties also clears the cached string, which New() has just set
        ''' to Nothing.
        ''' </summary>
        Public Sub New(ByVal bIsWritable As Boolean, ByVal bIsKeyless As Boolean, ByVal recordType As Type, ByVal recordId As KeyValue, ByVal virtualId As String)
            MyClass.New()

            IsWritable = bIsWritable
            IsKeyless = bIsKeyless
            Me.RecordType = recordType
            Me.RecordId = recordId
            Me.VirtualId = virtualId
        End Sub

        ''' <summary>
        ''' Each setter calls this; without it, ToString, Equals and GetHashCode would keep using a
        ''' string built from old values.
        ''' </summary>
        Private Sub OnPropertyChanged()
            _CachedToStringValue = Nothing
        End Sub

        Public Overrides Function ToString() As String
            ' The key starts with RecordId's text when it is set, otherwise with VirtualId marked
            ' as virtual. For example, RecordId "5", a writable type MyApp.Order and not keyless
            ' give "5MyApp.OrderRW".
            If IsNothing(_CachedToStringValue) Then
                If Not IsNothing(RecordId) Then
                    _CachedToStringValue = CreateHashKeyString(RecordId.ToString(), RecordType, IsWritable, False, IsKeyless)
                ElseIf Not IsNothing(VirtualId) Then
                    _CachedToStringValue = CreateHashKeyString(VirtualId, RecordType, IsWritable, True, IsKeyless)
                Else
                    ' With neither id, the builder starts empty, so the key is just type and
                    ' flags, e.g. "MyApp.OrderROV", and all such keys of one type and flags are
                    ' equal.
                    _CachedToStringValue = CreateHashKeyString(Nothing, RecordType, IsWritable, True, IsKeyless)
                End If
            End If
            Return _CachedToStringValue
        End Function
        ''' <summary>
        ''' Derived from the other fields and rebuilt on demand, so it is left out of serialization.
        ''' </summary>
        <NonSerialized()> _
        Private _CachedToStringValue As String

        Private Overloads Shared Function CreateHashKeyString(ByVal recordId As String, ByVal recordType As Type, ByVal isWritable As Boolean, ByVal isVirtualId As Boolean, ByVal isKeyless As Boolean) As String

            Dim retValue As String

            ' 256 is only an initial capacity; the builder grows as needed. A Nothing recordId
            ' starts it empty.
            Dim sb As New StringBuilder(recordId, 256)
            sb.Append(recordType.ToString())
            'to segregate from other cones that may enter here
            If isWritable Then
                sb.Append("RW")
            Else
                sb.Append("RO")
            End If
            ' Keeps a virtual id apart from a record id with the same text: "7" as RecordId gives
            ' "7MyApp.OrderRO", as VirtualId "7MyApp.OrderROV".
            If isVirtualId Then
                sb.Append("V")
            End If
            ' Likewise separates keyless keys from keyed ones with otherwise equal parts.
            If isKeyless Then
                sb.Append("!K")
            End If
            retValue = sb.ToString()
            Return retValue
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            Try
                If IsNothing(obj) Then
                    Return False
                End If
                If Not GetType(RecordCacheHashKey).IsInstanceOfType(obj) Then
                    Return False
                End If
                Dim reco As RecordCacheHashKey = CType(obj, RecordCacheHashKey)
                ' Both flags also appear in the strings; this check rejects a mismatch before any
                ' string is built.
                If Not (Me.IsWritable = reco.IsWritable AndAlso Me.IsKeyless = reco.IsKeyless) Then
                    Return False
                End If
                ' obj.ToString() uses the other key's own cache; this string comparison is the
                ' same value GetHashCode hashes.
                If ToString() <> obj.ToString() Then
                    Return False
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' If building the string throws, the key hashes to -1.
                Dim hashString As String = ToString()
                Return hashString.GetHashCode
            Catch
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Values pass through the constructor, so the clone starts with no cached string; RecordId
        ''' and RecordType are reference types and are not duplicated.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return New RecordCacheHashKey(IsWritable, IsKeyless, RecordType, RecordId, VirtualId)
        End Function
    End Class
End Namespace
