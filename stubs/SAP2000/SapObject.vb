' Stand-in for the structural-analysis program (SAP2000.exe) behind its API: it keeps the model it is
' given in memory and prints it on View.RefreshView. No files, no analysis.
Namespace ZENLELIX.SAP2000.API

    Module Program
        Sub Main()
        End Sub
    End Module

    Public Class SapObject
        Implements cOAPI

        Private ReadOnly Model As New Model

        Public ReadOnly Property SapModel As cSapModel Implements cOAPI.SapModel
            Get
                Return Model
            End Get
        End Property

        ''' <summary>
        ''' Visible and FileName are ignored and no program starts, whereas SAP2000's
        ''' ApplicationStart launches the program, shown only when Visible is True, and opens
        ''' FileName when one is given.
        ''' </summary>
        Public Function ApplicationStart(Units As eUnits, Visible As Boolean, FileName As String) As Integer Implements cOAPI.ApplicationStart
            Return Model.InitializeNewModel(Units)
        End Function

        ''' <summary>
        ''' FileSave is ignored and only the model is emptied, whereas SAP2000's ApplicationExit
        ''' closes the program and saves the model file first when FileSave is True.
        ''' </summary>
        Public Function ApplicationExit(FileSave As Boolean) As Integer Implements cOAPI.ApplicationExit
            Return Model.NewBlank()
        End Function
    End Class

    ''' <summary>The model and all its member objects (points merge within MergeTol).</summary>
    Friend Class Model
        Implements cSapModel, cFile, cPropArea, cAreaObj, cPointObj, cConstraint, cView

        Private Class Point
            Public Name As String, X, Y, Z As Double, Constraints As New List(Of String)
        End Class

        Private Class Area
            Public Name, Prop As String, Points As String()
        End Class

        Private Units As eUnits = eUnits.kip_in_F
        Private MergeTol As Double = 0.001
        Private ReadOnly Props As New Dictionary(Of String, String)
        Private ReadOnly Points As New List(Of Point)
        Private ReadOnly Areas As New List(Of Area)
        Private ReadOnly Bodies As New Dictionary(Of String, Boolean())

        Public ReadOnly Property File As cFile = Me Implements cSapModel.File
        Public ReadOnly Property PropArea As cPropArea = Me Implements cSapModel.PropArea
        Public ReadOnly Property AreaObj As cAreaObj = Me Implements cSapModel.AreaObj
        Public ReadOnly Property PointObj As cPointObj = Me Implements cSapModel.PointObj
        Public ReadOnly Property ConstraintDef As cConstraint = Me Implements cSapModel.ConstraintDef
        Public ReadOnly Property View As cView = Me Implements cSapModel.View

        Public Function InitializeNewModel(Units As eUnits) As Integer Implements cSapModel.InitializeNewModel
            Me.Units = Units
            MergeTol = 0.001
            Return NewBlank()
        End Function

        Public Function GetMergeTol(ByRef MergeTol As Double) As Integer Implements cSapModel.GetMergeTol
            MergeTol = Me.MergeTol
            Return 0
        End Function

        Public Function SetMergeTol(MergeTol As Double) As Integer Implements cSapModel.SetMergeTol
            Me.MergeTol = MergeTol
            Return 0
        End Function

        Public Function NewBlank() As Integer Implements cFile.NewBlank
            Props.Clear() : Points.Clear() : Areas.Clear() : Bodies.Clear()
            Return 0
        End Function

        Public Function SetShell(Name As String, ShellType As Integer, MatProp As String, MatAng As Double, Thickness As Double, Bending As Double, Optional Color As Integer = -1, Optional Notes As String = "", Optional GUID As String = "") As Integer Implements cPropArea.SetShell
            Props(Name) = FormattableString.Invariant($"shell type {ShellType}, material {MatProp}, angle {MatAng}, thickness {Thickness}, bending {Bending}")
            Return 0
        End Function

        Public Function AreaCount() As Integer Implements cAreaObj.Count
            Return Areas.Count
        End Function

        ''' <summary>Adds the corners as merged points; fails (1) and keeps nothing when two corners are one point.</summary>
        Public Function AddByCoord(NumberPoints As Integer, ByRef X() As Double, ByRef Y() As Double, ByRef Z() As Double, ByRef Name As String, Optional PropName As String = "Default", Optional UserName As String = "", Optional CSys As String = "Global") As Integer Implements cAreaObj.AddByCoord
            ' UserName and CSys are ignored, so areas are always numbered and coordinates are read
            ' as global, unlike SAP2000, which names the area UserName when one is given and reads
            ' coordinates in CSys.
            Dim before = Points.Count
            Dim names(NumberPoints - 1) As String
            For i = 0 To NumberPoints - 1
                names(i) = PointAt(X(i), Y(i), Z(i))
            Next
            If names.Distinct().Count() < NumberPoints Then
                Points.RemoveRange(before, Points.Count - before)
                Return 1
            End If
            Name = CStr(Areas.Count + 1)
            Areas.Add(New Area With {.Name = Name, .Prop = PropName, .Points = names})
            Return 0
        End Function

        Public Function SetProperty(Name As String, PropName As String) As Integer Implements cAreaObj.SetProperty
            Dim a = Areas.Find(Function(x) x.Name = Name)
            If a Is Nothing Then Return 1
            a.Prop = PropName
            Return 0
        End Function

        Public Function PointCount() As Integer Implements cPointObj.Count
            Return Points.Count
        End Function

        Public Function AddCartesian(X As Double, Y As Double, Z As Double, ByRef Name As String, Optional UserName As String = "", Optional CSys As String = "Global") As Integer Implements cPointObj.AddCartesian
            ' UserName and CSys have no effect here either.
            Name = PointAt(X, Y, Z)
            Return 0
        End Function

        Public Function SetConstraint(Name As String, ConstraintName As String, Optional ItemType As eItemType = eItemType.Objects) As Integer Implements cPointObj.SetConstraint
            Dim p = Points.Find(Function(x) x.Name = Name)
            If p Is Nothing Then Return 1
            If Not p.Constraints.Contains(ConstraintName) Then p.Constraints.Add(ConstraintName)
            Return 0
        End Function

        Public Function SetBody(Name As String, ByRef Value() As Boolean, Optional CSys As String = "Global") As Integer Implements cConstraint.SetBody
            Bodies(Name) = CType(Value.Clone(), Boolean())
            Return 0
        End Function

        ''' <summary>Prints the whole model as plain text to standard output.</summary>
        Public Function RefreshView() As Integer Implements cView.RefreshView
            Console.WriteLine(FormattableString.Invariant($"Units: {Units}, merge tolerance {MergeTol}"))
            Console.WriteLine("Shell properties:")
            For Each p In Props
                Console.WriteLine($"  {p.Key}: {p.Value}")
            Next
            Console.WriteLine("Points:")
            For Each p In Points
                Console.WriteLine(FormattableString.Invariant($"  {p.Name}: {p.X}, {p.Y}, {p.Z}"))
            Next
            Console.WriteLine("Areas:")
            For Each a In Areas
                Console.WriteLine($"  {a.Name}: property {a.Prop}, points {String.Join(", ", a.Points)}")
            Next
            Console.WriteLine("Constraints:")
            For Each b In Bodies
                Dim pts = Points.Where(Function(p) p.Constraints.Contains(b.Key)).Select(Function(p) p.Name)
                Console.WriteLine($"  {b.Key}: body {String.Join(" ", b.Value)}, points {String.Join(", ", pts)}")
            Next
            Return 0
        End Function

        ''' <summary>The name of the point within MergeTol of (x, y, z); a new point when there is none.</summary>
        Private Function PointAt(x As Double, y As Double, z As Double) As String
            Dim p = Points.Find(Function(q) Math.Sqrt((q.X - x) ^ 2 + (q.Y - y) ^ 2 + (q.Z - z) ^ 2) <= MergeTol)
            If p Is Nothing Then
                p = New Point With {.Name = CStr(Points.Count + 1), .X = x, .Y = y, .Z = z}
                Points.Add(p)
            End If
            Return p.Name
        End Function
    End Class

End Namespace
