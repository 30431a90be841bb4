Imports System.ComponentModel

Namespace Global.ZENLELIX.ZENLELIXCommon

    ''' <summary>
    ''' Root of the model hierarchy: copy from another instance, clone, and the stream hooks.
    ''' </summary>
    Public MustInherit Class cModelBase
        ''' <summary>Copies the base data from inValue; Nothing gives the defaults.</summary>
        Protected Overridable Sub InitializeMeFrom(ByVal inValue As cModelBase)
        End Sub

        ''' <summary>
        ''' MemberwiseClone makes a shallow copy: value fields are copied, but reference fields such
        ''' as arrays or nested model objects are shared by the clone and the original, so a derived
        ''' class with mutable members needs its own override to copy them.
        ''' </summary>
        Public Overridable Function Clone() As cModelBase
            Return CType(Me.MemberwiseClone(), cModelBase)
        End Function

        ''' <summary>The base writes and reads no data of its own.</summary>
        Protected Overridable Sub ReadSelf(ByVal stream As IStreamRead)
        End Sub

        Protected Overridable Sub WriteSelf(ByVal stream As IStreamWrite)
        End Sub
    End Class

    ''' <summary>
    ''' A model object with a name; only live objects are meshed, drawn and exported.
    ''' </summary>
    Public Class cModelNamed
        Inherits cModelBase

        ''' <summary>
        ''' Name and Alive start as "" and True, and InitializeMeFrom without a cModelNamed source
        ''' resets them to exactly these values, so the two places must agree.
        ''' </summary>
        Public Property Name As String = ""
        <Browsable(False)>
        Public Property Alive As Boolean = True

        ''' <summary>
        ''' The base copy runs first, then this class's fields; a source that is Nothing or not a
        ''' cModelNamed resets Name and Alive to the defaults rather than leaving them. For example,
        ''' cBaseObject.New(other) takes other's Name and Alive, while cBaseObject.New() clears the
        ''' name.
        ''' </summary>
        Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
            MyBase.InitializeMeFrom(inValue)
            Dim src As cModelNamed = TryCast(inValue, cModelNamed)
            If src Is Nothing Then
                Name = ""
                Alive = True
            Else
                Name = src.Name
                Alive = src.Alive
            End If
        End Sub
    End Class

    ''' <summary>Stable identity of a class for the stream serializer.</summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public Class cClassIDAttribute
        Inherits Attribute

        ''' <summary>
        ''' Parsed once in the constructor; New Guid throws FormatException for a malformed string,
        ''' so a bad argument only shows when reflection creates the attribute, not at compile time.
        ''' </summary>
        Public ReadOnly Property ClassID As Guid

        Public Sub New(ByVal guid As String)
            ClassID = New Guid(guid)
        End Sub
    End Class

    Public Interface IStreamRead
        Sub ReadStart()
        ''' <summary>
        ''' value is ByRef: an implementation stores what it read into the caller's variable.
        ''' </summary>
        Sub Read(ByVal name As String, ByRef value As Integer)
        Sub ReadEnd()
    End Interface

    Public Interface IStreamWrite
        Sub WriteStart(ByVal typeName As String)
        Sub Write(ByVal name As String, ByVal value As Integer)
        Sub WriteEnd()
    End Interface

    Public Class cException
        Inherits Exception

        Public Enum eType
            NullReference
            StreamVersionNotSupported
        End Enum

        ''' <summary>
        ''' The member name becomes the message: New
        ''' cException(eType.StreamVersionNotSupported).Message is "StreamVersionNotSupported".
        ''' </summary>
        Public Sub New(ByVal t As eType)
            MyBase.New(t.ToString())
        End Sub
    End Class

    ''' <summary>Text lookup; no translations are installed, so the text itself comes back.</summary>
    Public Class cI18N
        Public Shared Function GT(ByVal text As String, ByVal context As String) As String
            Return text
        End Function
    End Class

    ''' <summary>
    ''' Lists the properties of an object in SortOrder first, the rest after in name order.
    ''' </summary>
    Public Class cPropertyNameSorterBase
        Inherits ExpandableObjectConverter

        Public Property SortOrder As String() = {}

        ''' <summary>
        ''' Passing True skips the object's custom type descriptor and reads its declared
        ''' properties; Sort puts names found in SortOrder first, in that order, and the rest
        ''' alphabetically, so the empty default gives plain name order and a SortOrder name with no
        ''' matching property is ignored.
        ''' </summary>
        Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As Attribute) As PropertyDescriptorCollection
            Return TypeDescriptor.GetProperties(value, attributes, True).Sort(SortOrder)
        End Function
    End Class

    Public MustInherit Class cDescriptionAttributeBase
        Inherits DescriptionAttribute

        Public Sub New(ByVal Description As String)
            MyBase.New(Description)
        End Sub

        ''' <summary>
        ''' A derived attribute returns the type it describes; its FullName is the context passed to
        ''' cI18N.GT.
        ''' </summary>
        Protected MustOverride ReadOnly Property MyType() As Type

        Public Overrides ReadOnly Property Description As String
            Get
                Return cI18N.GT(DescriptionValue, MyType.FullName)
            End Get
        End Property
    End Class

    Public MustInherit Class cCategoryAttributeBase
        Inherits CategoryAttribute

        Public Sub New(ByVal CategoryData As String)
            MyBase.New(CategoryData)
        End Sub

        Protected MustOverride ReadOnly Property MyType() As Type

        ''' <summary>
        ''' CategoryAttribute calls this when Category is first read and keeps the result, so a
        ''' lookup change after that is not seen by the same attribute instance.
        ''' </summary>
        Protected Overrides Function GetLocalizedString(ByVal value As String) As String
            Return cI18N.GT(value, MyType.FullName)
        End Function
    End Class

    Public MustInherit Class cDisplayNameAttributeBase
        Inherits DisplayNameAttribute

        Public Sub New(ByVal DisplayText As String)
            MyBase.New(DisplayText)
        End Sub

        Protected MustOverride ReadOnly Property MyType() As Type

        Public Overrides ReadOnly Property DisplayName As String
            Get
                ' cI18N.GT returns its text unchanged, so this is DisplayNameValue itself.
                Return cI18N.GT(DisplayNameValue, MyType.FullName)
            End Get
        End Property
    End Class

    ''' <summary>How a property shows as a column of a user table.</summary>
    Public MustInherit Class cUserTableAttributeBase
        Inherits Attribute

        Public ReadOnly DefaultUserFieldName As String
        Public ReadOnly ShowField As Boolean
        Public ReadOnly RepeatFieldAtTableBreaks As Boolean

        ''' <summary>
        ''' The parameters share the fields' names, so Me. is needed to reach the fields, and being
        ''' ReadOnly the fields can only be set here.
        ''' </summary>
        Public Sub New(ByVal DefaultUserFieldName As String, ByVal ShowField As Boolean, ByVal RepeatFieldAtTableBreaks As Boolean)
            Me.DefaultUserFieldName = DefaultUserFieldName
            Me.ShowField = ShowField
            Me.RepeatFieldAtTableBreaks = RepeatFieldAtTableBreaks
        End Sub

        Protected MustOverride ReadOnly Property MyType() As Type
    End Class

    ''' <summary>Database units; the enum values are the analysis program's unit codes.</summary>
    Public Class cUnits
        ''' <summary>
        ''' xApp.InitializeApplication turns the length code into units per inch: inch, or any value
        ''' it does not list, gives 1, mm gives 25.4 and ft gives 1/12.
        ''' </summary>
        Public Enum eLength
            inch = 1
            ft = 2
            micron = 3
            mm = 4
            cm = 5
            m = 6
        End Enum

        Public Enum eForce
            lb = 1
            kip = 2
            N = 3
            kN = 4
            kgf = 5
            tonf = 6
        End Enum

        Public Enum eTemperature
            F = 1
            C = 2
        End Enum

        ''' <summary>
        ''' A new cUnits means inch, kip and Fahrenheit, which agrees with the length factor of 1
        ''' that xApp starts with.
        ''' </summary>
        Public Property Length As eLength = eLength.inch
        Public Property Force As eForce = eForce.kip
        Public Property Temperature As eTemperature = eTemperature.F
    End Class

    Public Enum eMouseToolTypes
        Pointer
        SelectPointer
        MarkForSelection
        Zoom
        Camera
        Pan
        SlideComponent
    End Enum

    ''' <summary>Base form with a help provider.</summary>
    Public Class fFormBase
        Inherits Form

        Protected HelpProvider1 As New HelpProvider
    End Class

End Namespace
