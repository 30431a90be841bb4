Namespace Global.ZENLELIX.NAUtil.Common

    ''' <summary>
    ''' Named model object that can be selected. New() initializes; New(False) leaves it to the
    ''' derived class.
    ''' </summary>
    Public Class cBaseObject
        Inherits ZENLELIXCommon.cModelNamed

        <System.ComponentModel.Browsable(False)>
        Public Property Selected As Boolean

        Public Sub New()
            Me.New(True)
        End Sub

        Public Sub New(ByVal DoInitialize As Boolean)
            If DoInitialize Then Initialize()
        End Sub

        Public Sub New(ByVal value As cBaseObject)
            InitializeMeFrom(value)
        End Sub

        ''' <summary>Applies the defaults of the most derived class.</summary>
        Public Sub Initialize()
            InitializeMeFrom(Nothing)
        End Sub
    End Class

    Public Class cBaseObjectCollection
        Inherits List(Of cBaseObject)
    End Class

    ''' <summary>
    ''' Line-oriented tag/value text: one node or value per line, indented by tabs.
    ''' </summary>
    Public Class cXMLStream
        Private m_Lines As New List(Of String)
        Private m_Pos As Integer

        Public Sub New(Optional ByVal text As String = "")
            If text <> "" Then m_Lines.AddRange(text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        End Sub

        Public ReadOnly Property Tab As String = vbTab
        Public ReadOnly Property TagText As String
        Public ReadOnly Property ValDouble As Double

        Public Sub WriteNodeStart(ByVal tag As String, ByVal tab As String)
            m_Lines.Add(tab & "<" & tag & ">")
        End Sub

        Public Sub WriteNodeEnd(ByVal tag As String, ByVal tab As String)
            m_Lines.Add(tab & "</" & tag & ">")
        End Sub

        Public Sub WriteValueLine(ByVal tag As String, ByVal value As Double, ByVal tab As String, ByVal unitType As String)
            m_Lines.Add(tab & "<" & tag & " unit=""" & unitType & """>" & value.ToString("R", Globalization.CultureInfo.InvariantCulture) & "</" & tag & ">")
        End Sub

        Public Function EOF() As Boolean
            Return m_Pos >= m_Lines.Count
        End Function

        ''' <summary>Reads the next line: its tag (an end tag keeps its slash) and its value.</summary>
        Public Sub ReadNextLine()
            Dim s As String = m_Lines(m_Pos).Trim()
            m_Pos += 1
            Dim close As Integer = s.IndexOf(">"c)
            _TagText = s.Substring(1, close - 1).Split(" "c)(0)
            _ValDouble = 0
            Dim valEnd As Integer = s.IndexOf("<"c, close)
            If valEnd > close Then Double.TryParse(s.Substring(close + 1, valEnd - close - 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, _ValDouble)
        End Sub
    End Class

    ''' <summary>The application's database units and the length factor they give.</summary>
    Public Class xApp
        Public Shared Property Units As New ZENLELIXCommon.cUnits
        ''' <summary>Length units per inch.</summary>
        Public Shared Property ApproxLFactor As Double = 1

        Public Shared Sub InitializeApplication(ByVal u As ZENLELIXCommon.cUnits)
            Units = u
            Select Case u.Length
                Case ZENLELIXCommon.cUnits.eLength.ft : ApproxLFactor = 1 / 12
                Case ZENLELIXCommon.cUnits.eLength.micron : ApproxLFactor = 25400
                Case ZENLELIXCommon.cUnits.eLength.mm : ApproxLFactor = 25.4
                Case ZENLELIXCommon.cUnits.eLength.cm : ApproxLFactor = 2.54
                Case ZENLELIXCommon.cUnits.eLength.m : ApproxLFactor = 0.0254
                Case Else : ApproxLFactor = 1
            End Select
        End Sub
    End Class

End Namespace
