' Server-side validators for web form fields, plus the item, collection and event-argument types a
' repeater control builds on. Each BaseGalvaVikValidator subclass here names its browser-side
' check in its constructor, reads the field through GetValueToValidate and treats an empty value
' as valid. The e-mail check splits the address at its last @, then tests the local part, each
' dot-separated label and the final label in turn. CustomValidator and CompareValidator wrap the
' framework validators instead, add the same defaults and register the shared client script during
' PreRender. RepeaterItem keeps a destroyed flag in view state, so a removed item is removed again
' on postback, and DummyDataSource yields a given number of empty items.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Configuration
Imports System.Text.RegularExpressions
Imports System.Net

Namespace GalvaVik.Base.Web.UI.WebControls

    ''' <summary>
    ''' An empty field passes; otherwise the text must have a non-empty part before its last @ and a
    ''' domain that is either a four-part IP address or a run of letter, digit and hyphen labels.
    ''' </summary>
    <ToolboxData("<{0}:EmailValidator runat=server></{0}:EmailValidator>"), DefaultProperty("Text")> _
    Public Class EmailValidator
        Inherits BaseGalvaVikValidator

        Public Sub New()
            Me.ClientValidationFunction = "Fev_EmailValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            ' Surrounding spaces are removed first, so a field holding only blanks counts as empty
            ' and passes.
            Dim value As String = Trim(GetValueToValidate)
            If Len(value) < 1 Then Return True

            Return IsValidValue(value, False)
        End Function


        ''' <summary>
        ''' Shared, so an address can be checked without a validator instance; bValidateTld True
        ''' makes the final label match the known extension list instead of the plain label rule.
        ''' </summary>
        Public Shared Function IsValidValue(ByVal emailAddress As String, _
                ByVal bValidateTld As Boolean) As Boolean

            If Len(emailAddress) < 1 Then Return False

            'break up the address
            Dim account As String
            Dim domain As String

            Dim i As Integer = emailAddress.LastIndexOf("@")

            If i < 0 Then Return False

            account = emailAddress.Substring(0, i)
            domain = emailAddress.Substring(i + 1)

            'check the account part 
            If Not IsValidAccount(account) Then Return False

            'check the domain part
            If Not IsValidDomain(domain, bValidateTld) Then Return False

            Return True
        End Function


        Private Shared Function IsValidAccount(ByVal account As String) As Boolean
            If Len(account) < 1 Then Return False

            Return True
        End Function

        Private Shared Function IsValidDomain(ByVal domain As String, _
                ByVal bValidateTld As Boolean) As Boolean
            If Len(domain) < 1 Then Return False

            'break up the domain into subdomains
            'domain is any combination of domains and subdomains, 
            'separated by '.', 
            'e.g., www.example.com, 11.22.33.44, etc.
            Dim tld As String
            ' Split keeps empty pieces, so a leading, trailing or doubled dot yields an empty
            ' label that later fails the label pattern; a domain with no dot yields one element,
            ' which is then treated as the final label on its own.
            Dim subdomains() As String = Split(domain, ".")
            Dim i As Integer

            'first check if the 'domain' is actually an i.p. address
            'an ipv4 address takes the form:  
            '         *.*.*.*
            'where each * is 0-255

            '.NET offers built-in functionality to 
            'evaluate whether a given string is a valid ip or not.
            Dim bIsIP As Boolean = False

            If subdomains.Length = 4 Then
                Try
                    Dim ip As IPAddress = IPAddress.Parse(domain)
                    bIsIP = True
                Catch
                    'nothing checks needed here, unless you want to know 
                    'which constraint was violated
                End Try
                If bIsIP Then Return bIsIP
            End If

            'check and validate subdomain(s)
            'evaluate everything but the last subdomain (which is tld)
            For i = 0 To subdomains.Length - 2
                If Not IsValidSubDomain(subdomains(i)) Then Return False
            Next

            'evaluate last subdomain (tld - top-level-domain)
            'tld, can be:
            '.com, org, net, mil, edu, COUNTRY CODES (ie. .us, .uk, .ca, etc.)
            tld = subdomains(subdomains.Length - 1)
            ' With bValidateTld the final label must be 2 to 6 characters and in the extension
            ' list, so example.com passes but example.xyz fails; otherwise it only needs to be a
            ' valid label.
            If bValidateTld Then
                If Not IsValidDomainExtension(tld) Then Return False
            Else
                If Not IsValidSubDomain(tld) Then Return False
            End If

            Return True
        End Function

        Private Shared Function IsValidSubDomain(ByVal subdomain As String) As Boolean
            ' One or more ASCII letters, digits or hyphens, ignoring case; \z anchors at the very
            ' end of the string, and underscores, dots or empty labels fail.
            Dim re As New Regex("^([a-z0-9-]+)\z", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

            Return re.IsMatch(subdomain)
        End Function

        'all of the 2 character domainextension (country codes)
        Private Shared Function IsValidDomainExtension( _
                ByVal domainExtension As String) As Boolean
            ' Lengths outside 2 to 6 are rejected before the pattern is built; six is the longest
            ' entry, museum.
            Dim iLen As Integer = Len(domainExtension)
            If iLen < 2 OrElse iLen > 6 Then Return False

            Dim pattern As New System.Text.StringBuilder(1024)
            ' Two-letter entries are grouped by first letter with a class for the second, so uk
            ' and us match u[agkmsyz] while ux does not.
            pattern.Append("^(")
            pattern.Append("a[c-gil-oq-uwz]|")
            pattern.Append("b[a-bd-jm-or-tvwyz]|")
            pattern.Append("c[acdf-ik-orsuvx-z]|")
            pattern.Append("d[ejkmoz]|")
            pattern.Append("e[ceghr-u]|")
            pattern.Append("f[i-kmorx]|")
            pattern.Append("g[abd-ilmnp-uwy]|")
            pattern.Append("h[kmnrtu]|")
            pattern.Append("i[delm-oq-t]|")
            pattern.Append("j[emop]|")
            pattern.Append("k[eg-imnprwyz]|")
            pattern.Append("l[a-cikr-vy]|")
            pattern.Append("m[acdghk-z]|")
            pattern.Append("n[ace-giloprtuz]|")
            pattern.Append("om|")
            pattern.Append("p[ae-hk-nrtwy]|")
            pattern.Append("qa|")
            pattern.Append("r[eouw]|")
            pattern.Append("s[a-eg-ort-vyz]|")
            pattern.Append("t[cdf-hjkm-prtvwz]|")
            pattern.Append("u[agkmsyz]|")
            pattern.Append("v[aceginu]|")
            pattern.Append("w[fs]|")
            pattern.Append("y[etu]|")
            pattern.Append("z[admrw]|")
            'non-geographic domains and international treaty org. states
            pattern.Append("com|")
            pattern.Append("edu|")
            pattern.Append("net|")
            pattern.Append("org|")
            pattern.Append("mil|")
            pattern.Append("gov|")
            pattern.Append("biz|")
            pattern.Append("pro|")
            pattern.Append("aero|")
            pattern.Append("coop|")
            pattern.Append("info|")
            pattern.Append("name|")
            pattern.Append("int|")
            pattern.Append("museum")
            pattern.Append(")$")

            ' The ^( ... )$ wrapper makes the whole extension equal one alternative, so comx does
            ' not match through com; COM matches because case is ignored.
            Dim re As New Regex(pattern.ToString, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            Return re.IsMatch(domainExtension)
        End Function

    End Class


    ''' <summary>
    ''' An empty field passes; otherwise the text must parse through DateParser.ParseDate with the
    ''' given pattern, and any exception during the check makes it invalid.
    ''' </summary>
    <ToolboxData("<{0}:DateTimeValidator runat=server></{0}:DateTimeValidator>"), DefaultProperty("Text")> _
    Public Class DateTimeValidator
        Inherits BaseGalvaVikValidator


        Public Sub New()
            Me.ClientValidationFunction = "Fev_DateTimeValidatorEvaluateIsValid"
        End Sub

        ''' <summary>
        ''' When False, a value carrying a time of day fails; the setting is also rendered onto the
        ''' element in AddAttributesToRender.
        ''' </summary>
        <Bindable(True), DefaultValue("True"), Category("Behavior")> _
        Public Property AllowTime() As Boolean = True

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As String = GetValueToValidate()
            If IsNothing(value) OrElse value = "" Then Return True
            Try
                Dim i As DateTime = DateParser.ParseDate(value, "M/d/yyyy H:mm:ss.fff")
                If Not AllowTime Then
                    'Check if it has time components in it
                    If i <> Date.Parse(i.ToShortDateString) Then
                        Return False
                    End If
                End If

            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            ' Puts AllowTime on the rendered validator so browser-side script can read the same
            ' setting; the False argument leaves the value unencoded.
            writer.AddAttribute("AllowTime", Me.AllowTime.ToString(), False)
        End Sub
    End Class

    ''' <summary>
    ''' Wraps the framework CustomValidator so it gets the project's display defaults, the
    ''' IValidatorComponent accessors and client script registration; CompareValidator below repeats
    ''' the same members.
    ''' </summary>
    <ToolboxData("<{0}:CustomValidator runat=server></{0}:CustomValidator>")> _
    Public Class CustomValidator
        Inherits System.Web.UI.WebControls.CustomValidator
        Implements GalvaVik.Base.IValidatorComponent
        Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper

        ''' <summary>
        ''' Created on first use around the control's own Attributes, so later reads return the same
        ''' wrapper.
        ''' </summary>
        Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(Me._HtmlAttributes) Then
                    _HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property


        ''' <summary>
        ''' Defaults are dynamic display, an asterisk as the inline text and the validator CSS
        ''' class; markup can override each.
        ''' </summary>
        Public Sub New()
            Me.Display = ValidatorDisplay.Dynamic
            Me.Text = "*"
            Me.CssClass = "validator"
        End Sub

        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            MyBase.OnDataBinding(e)

            ' Base binding runs first, so bound property values are in place before
            ' RecordControl.InitValidator receives this validator.
            RecordControl.InitValidator(Me)
        End Sub
        Public Function GetValueToValidate() As String Implements GalvaVik.Base.IValidatorComponent.GetValueToValidate
            ' Without a ControlToValidate ID the result is Nothing.
            If Len(Me.ControlToValidate) > 0 Then Return Me.GetControlValidationValue(Me.ControlToValidate)
            Return Nothing
        End Function

        Public Function GetControlToValidate() As Control Implements GalvaVik.Base.IValidatorComponent.GetControlToValidate
            ' The ID is looked up in this validator's naming container, so the target must sit in
            ' the same container, such as the same repeater item.
            If Len(Me.ControlToValidate) > 0 Then Return Me.NamingContainer.FindControl(Me.ControlToValidate)
            Return Nothing
        End Function
        Protected Overridable Sub RegisterClientScript()

            BaseGalvaVikValidator.RegisterGalvaVikClientValidationScript(Me.Page)

        End Sub

        Private Sub BaseGalvaVikValidator_PreRender(ByVal sender As Object, _
                ByVal e As System.EventArgs) Handles MyBase.PreRender
            ' The shared client validation script is registered only when client validation is
            ' enabled.
            If EnableClientScript Then Me.RegisterClientScript()
        End Sub

    End Class


    <ToolboxData("<{0}:CurrencyValidator runat=server></{0}:CurrencyValidator>"), DefaultProperty("Text")> _
    Public Class CurrencyValidator
        Inherits NumberValidator

        Public Sub New()
            Me.ClientValidationFunction = "Fev_CurrencyValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid( _
                     ByVal value As String) As Boolean
            ' Every dollar sign is removed before the number check, so $1,200.50 reaches
            ' NumberValidator as 1,200.50; a Nothing value is passed on unchanged.
            If Not IsNothing(value) Then
                value = value.Replace("$", "")
            End If
            Return MyBase.EvaluateIsValid(value)
        End Function
    End Class


    <ToolboxData("<{0}:CreditCardNumberValidator runat=server></{0}:CreditCardNumberValidator>"), DefaultProperty("Text")> _
    Public Class CreditCardNumberValidator
        Inherits BaseGalvaVikValidator


        Public Sub New()
            Me.ClientValidationFunction = "Fev_CreditCardNumberValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As String = GetValueToValidate()
            If IsNothing(value) OrElse value = "" Then Return True

            If Not CreditCardNumberColumn.IsValidCardNumber(value) Then Return False

            Return True
        End Function
    End Class

    <ToolboxData("<{0}:CreditCardDateValidator runat=server></{0}:CreditCardDateValidator>"), DefaultProperty("Text")> _
    Public Class CreditCardDateValidator
        Inherits BaseGalvaVikValidator

        Public Sub New()
            Me.ClientValidationFunction = "Fev_CreditCardDateValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As String = GetValueToValidate()
            If IsNothing(value) OrElse value = "" Then Return True

            ' Two routes: text that parses as a full date must carry no time of day, and text that
            ' makes the parse throw must instead match month and year exactly.
            Try
                Dim i As DateTime = DateParser.ParseDate(value, "M/d/yyyy H:mm:ss.fff")
                ' The reparsed short date is midnight of that day, so any time component makes the
                ' two differ and the value fails.
                If i <> Date.Parse(i.ToShortDateString) Then
                    Return False
                End If
            Catch ex As Exception
                ' Text that is no date may still be a card's month and year, such as 12/27.
                Dim cardMonth As DateTime
                ' Invariant culture and exact formats mean 13/27 fails because 13 is no month, and
                ' 12-27 fails because the separator must be a slash.
                Return DateTime.TryParseExact(value.Trim(), New String() {"M/yy", "M/yyyy"}, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, cardMonth)
            End Try
            Return True
        End Function
    End Class


    <ToolboxData("<{0}:CountryValidator runat=server></{0}:CountryValidator>"), DefaultProperty("Text")> _
    Public Class CountryValidator
        Inherits BaseGalvaVikValidator


        Public Sub New()
            Me.ClientValidationFunction = "Fev_CountryValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As String = GetValueToValidate()
            If IsNothing(value) OrElse value = "" Then Return True

            Return IsValidValue(value)
        End Function
        Public Shared Function IsValidValue(ByVal countryParam As String) As Boolean
            Return True
        End Function

    End Class


    ''' <summary>
    ''' Same additions as CustomValidator above over the framework CompareValidator, whose
    ''' comparison rules are unchanged.
    ''' </summary>
    <ToolboxData("<{0}:CompareValidator runat=server></{0}:CompareValidator>")> _
    Public Class CompareValidator
        Inherits System.Web.UI.WebControls.CompareValidator
        Implements GalvaVik.Base.IValidatorComponent
        Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper

        Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(Me._HtmlAttributes) Then
                    _HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property


        Public Sub New()
            Me.Display = ValidatorDisplay.Dynamic
            Me.Text = "*"
            Me.CssClass = "validator"
        End Sub

        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            MyBase.OnDataBinding(e)

            RecordControl.InitValidator(Me)
        End Sub
        Public Function GetValueToValidate() As String Implements GalvaVik.Base.IValidatorComponent.GetValueToValidate
            If Len(Me.ControlToValidate) > 0 Then Return Me.GetControlValidationValue(Me.ControlToValidate)
            Return Nothing
        End Function

        Public Function GetControlToValidate() As Control Implements GalvaVik.Base.IValidatorComponent.GetControlToValidate
            If Len(Me.ControlToValidate) > 0 Then Return Me.NamingContainer.FindControl(Me.ControlToValidate)
            Return Nothing
        End Function
        Protected Overridable Sub RegisterClientScript()

            BaseGalvaVikValidator.RegisterGalvaVikClientValidationScript(Me.Page)

        End Sub

        Private Sub BaseGalvaVikValidator_PreRender(ByVal sender As Object, _
                ByVal e As System.EventArgs) Handles MyBase.PreRender
            If EnableClientScript Then Me.RegisterClientScript()
        End Sub

    End Class


    <ToolboxData("<{0}:BooleanValidator runat=server></{0}:BooleanValidator>"), DefaultProperty("Text")> _
    Public Class BooleanValidator
        Inherits BaseGalvaVikValidator

        Public Sub New()
            Me.ClientValidationFunction = "Fev_BooleanValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As String = GetValueToValidate()
            If IsNothing(value) OrElse value = "" Then Return True

            Return IsValidValue(value)
        End Function
        Public Shared Function IsValidValue(ByVal booleanParam As String) As Boolean
            Return True
        End Function

    End Class

    Public NotInheritable Class RepeaterItemEventArgs
        Inherits EventArgs

        Private _item As RepeaterItem

        Public ReadOnly Property Item() As RepeaterItem
            Get
                Return _item
            End Get
        End Property

        Public Sub New(ByVal item As RepeaterItem)
            _item = item
        End Sub
    End Class

    ''' <summary>
    ''' Indexed, countable view over the ArrayList passed in; it holds that list itself, so later
    ''' changes to the list show through.
    ''' </summary>
    Public Class RepeaterItemCollection
        Implements ICollection
        Implements IEnumerable

        Private _items As ArrayList

        Public Overridable ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As RepeaterItem
            Get
                ' The cast throws if the list holds anything other than a RepeaterItem at that
                ' index.
                Return CType(_items.Item(index), RepeaterItem)
            End Get
        End Property

        Public Sub New(ByVal items As ArrayList)
            _items = items
        End Sub

        ''' <summary>
        ''' Writes the items one after another from index onward, in list order.
        ''' </summary>
        Public Overridable Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

            Dim enumerator As IEnumerator = Me.GetEnumerator()

            While enumerator.MoveNext()
                array.SetValue(enumerator.Current, index)
                index += 1
            End While
        End Sub

        Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' One row of a repeater, numbered by itemIndex and tagged with its ListItemType; once
    ''' destroyed it has no children, renders nothing and skips data updates.
    ''' </summary>
    <ToolboxItem(False)> Public Class RepeaterItem
        Inherits Control
        Implements INamingContainer, GalvaVik.Base.IDataUpdater

        Private _itemIndex As Integer
        Private _itemType As ListItemType
        Private _dataItem As Object
        Private _isDestroyed As Boolean = False


        Public Overridable ReadOnly Property IsDestroyed() As Boolean
            Get
                Return _isDestroyed
            End Get
        End Property

        ''' <summary>
        ''' Clearing child view state as well keeps the removed children's saved state from being
        ''' reapplied; repeated calls do nothing.
        ''' </summary>
        Public Sub Destroy()
            If (Not _isDestroyed) Then
                _isDestroyed = True
                Controls.Clear()
                ClearChildViewState()
            End If
        End Sub

        ''' <summary>
        ''' Children were cleared on destroy, so pass dataBind True to rebuild them by binding
        ''' again; on an item that is not destroyed this does nothing.
        ''' </summary>
        Public Sub Undestroy(ByVal dataBind As Boolean)
            If (_isDestroyed) Then
                _isDestroyed = False
                If (dataBind) Then
                    Me.DataBind()
                End If
            End If
        End Sub

        Public Overridable Property DataItem() As Object
            Get
                Return _dataItem
            End Get
            Set(ByVal Value As Object)
                _dataItem = Value
            End Set
        End Property

        Public Overridable ReadOnly Property ItemIndex() As Integer
            Get
                Return _itemIndex
            End Get
        End Property

        Public Overridable ReadOnly Property ItemType() As ListItemType
            Get
                Return _itemType
            End Get
        End Property

        Public Sub New(ByVal itemIndex As Integer, ByVal itemType As ListItemType)
            _itemIndex = itemIndex
            _itemType = itemType
        End Sub

        Protected Overrides Function OnBubbleEvent(ByVal source As Object, ByVal e As System.EventArgs) As Boolean

            ' A command from any child is resent as a RepeaterCommandEventArgs naming this item
            ' and the original source; returning True stops the original event, so parents see
            ' only the wrapped one.
            If TypeOf e Is CommandEventArgs Then
                Dim commandArgs As New RepeaterCommandEventArgs(Me, source, DirectCast(e, CommandEventArgs))
                RaiseBubbleEvent(Me, commandArgs)
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)

            MyBase.LoadViewState(savedState)

            ' CBool of a missing entry gives False, so state saved without the flag leaves the
            ' item alive, while a saved True destroys it again after its state is restored.
            Dim destroyed As Boolean = CBool(ViewState("_isDestroyed"))
            If destroyed Then
                Destroy()
            End If
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' The flag is written before the base saves, so it is part of the returned state.
            ViewState("_isDestroyed") = _isDestroyed
            Return MyBase.SaveViewState()
        End Function

        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            If (IsDestroyed) Then
                Return
            End If

            MyBase.Render(writer)
        End Sub

        Public Overridable Sub UpdateData() Implements GalvaVik.Base.IDataUpdater.UpdateData
            ' Destroyed items skip the update; otherwise each direct child goes through
            ' MiscUtils.UpdateDataHelper.
            If (IsDestroyed = False) Then
                Dim ctrl As System.Web.UI.Control
                For Each ctrl In Controls
                    GalvaVik.Base.Utils.MiscUtils.UpdateDataHelper(ctrl)
                Next
            End If
        End Sub
    End Class

    Public NotInheritable Class RepeaterCommandEventArgs
        Inherits CommandEventArgs

        Private _item As RepeaterItem
        Private _commandSource As Object

        Public ReadOnly Property Item() As RepeaterItem
            Get
                Return _item
            End Get
        End Property

        Public ReadOnly Property CommandSource() As Object
            Get
                Return _commandSource
            End Get
        End Property

        Public Sub New(ByVal item As RepeaterItem, ByVal commandSource As Object, ByVal originalArgs As CommandEventArgs)
            ' The base constructor takes the command name and argument from the original
            ' arguments.
            MyBase.New(originalArgs)
            _item = item
            _commandSource = commandSource
        End Sub
    End Class

    ''' <summary>
    ''' A data source of a given size whose items are all Nothing; enumerating it yields exactly
    ''' dataItemCount values when that count is positive.
    ''' </summary>
    Friend Class DummyDataSource
        Implements ICollection
        Implements IEnumerable

        Private dataItemCount As Integer

        Public Overridable ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return dataItemCount
            End Get
        End Property

        Public ReadOnly Property IsReadOnly() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property

        Public Sub New(ByVal dataItemCount As Integer)
            Me.dataItemCount = dataItemCount
        End Sub

        Public Overridable Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

            Dim enumerator As IEnumerator = Me.GetEnumerator()

            While enumerator.MoveNext()
                array.SetValue(enumerator.Current, index)
                index += 1
            End While
        End Sub

        Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New DummyDataSourceEnumerator(dataItemCount)
        End Function

        Private Class DummyDataSourceEnumerator
            Implements IEnumerator

            Private count As Integer
            Private index As Integer

            Public Overridable ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return Nothing
                End Get
            End Property

            Public Sub New(ByVal count As Integer)
                Me.count = count
                Me.index = -1
            End Sub

            ''' <summary>
            ''' index starts at -1, so with count 3 MoveNext returns True three times (index 0, 1,
            ''' 2) and False from then on; a count of zero or less yields nothing.
            ''' </summary>
            Public Overridable Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                index += 1
                Return (index < count)
            End Function

            Public Overridable Sub Reset() Implements System.Collections.IEnumerator.Reset
                index = -1
            End Sub
        End Class
    End Class
End Namespace
