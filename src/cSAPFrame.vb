' Models structural frame members so they can be moved, bounded and drawn. Each cSAPFrame joins
' two cSAPPoint ends and carries start and end cSAPFrameSection objects, a name, a section name, a
' material and a spring value; cSAPPoints and cSAPFrames are thin indexed lists of these objects.
' Frame-level Transform, Move and UpdateBounds pass the same call to both ends. UpdateDisplay
' turns a frame into a cylinder mesh through GetGeometicMesh. It passes the mesh's triangles and
' lines to the mTemplatesMain helpers, which fill one graphics model that is then added to the DX
' model list.
Imports ZENLELIX.ExtendedTemplates.DX
Imports ZENLELIX.NAUtil.Gr3D
<ComClass()> Public Class cSAPFrameSection
    Implements System.Collections.IComparer
    Private mName As String
    Private mShape As SectionShapes
    Private mTotalD As Double, mTotalB As Double

    ''' <summary>
    ''' Leaves Name as Nothing and both dimensions at zero, and Shape keeps the enum's default
    ''' value.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' The three-argument constructor sets the shape to rectangular no matter what the two
    ''' dimensions are.
    ''' </summary>
    Sub New(ByVal inName As String, ByVal inTotalD As Double, ByVal inTotalB As Double)
        mName = inName
        mShape = SectionShapes.Rectanglular
        mTotalD = inTotalD
        mTotalB = inTotalB
    End Sub
    Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
        Return -1
    End Function

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property Shape() As SectionShapes
        Get
            Return mShape
        End Get
        Set(ByVal value As SectionShapes)
            mShape = value
        End Set
    End Property
    Public Property TotalD() As Double
        Get
            Return mTotalD
        End Get
        Set(ByVal value As Double)
            mTotalD = value
        End Set
    End Property
    Public Property TotalB() As Double
        Get
            Return mTotalB
        End Get
        Set(ByVal value As Double)
            mTotalB = value
        End Set
    End Property
End Class
Public Class cSAPPoint
    ''' <summary>
    ''' W is the homogeneous weight read only by Transform; a new point starts with W = 0.
    ''' </summary>
    Public X As Double, Y As Double, Z As Double, W As Double
    Sub New()

    End Sub
    Sub New(ByVal inX As Double, ByVal inY As Double, ByVal inZ As Double)
        X = inX : Y = inY : Z = inZ
    End Sub
    ''' <summary>
    ''' Treats the point as a row vector times inMat, so M41 to M43 act as the translation. For
    ''' example, with the identity matrix and M41 = 5, the point (1, 2, 3) becomes (6, 2, 3). The
    ''' fourth column is never read, so no perspective division happens and W itself is not changed
    ''' by the product.
    ''' </summary>
    Sub Transform(ByVal inMat As sMatrix)
        ' With W left at 0 the translation row would be ignored; setting it to 1 applies it, and
        ' the point keeps W = 1 afterwards.
        If W = 0 Then W = 1
        Dim mX As Double = X * inMat.M11 + Y * inMat.M21 + Z * inMat.M31 + W * inMat.M41
        Dim mY As Double = X * inMat.M12 + Y * inMat.M22 + Z * inMat.M32 + W * inMat.M42
        Dim mZ As Double = X * inMat.M13 + Y * inMat.M23 + Z * inMat.M33 + W * inMat.M43
        X = mX : Y = mY : Z = mZ
    End Sub
    Sub Move(ByVal inDx As Double, ByVal inDy As Double, ByVal inDz As Double)
        X += inDx : Y += inDy : Z += inDz
    End Sub
    ''' <summary>
    ''' The box can only grow, so the caller has to seed it first; a box that starts at all zeros
    ''' will always contain the origin.
    ''' </summary>
    Sub UpdateBounds(ByRef inBound As sBounds3D)
        inBound.MinX = System.Math.Min(inBound.MinX, X)
        inBound.MinY = System.Math.Min(inBound.MinY, Y)
        inBound.MinZ = System.Math.Min(inBound.MinZ, Z)
        inBound.MaxX = System.Math.Max(inBound.MaxX, X)
        inBound.MaxY = System.Math.Max(inBound.MaxY, Y)
        inBound.MaxZ = System.Math.Max(inBound.MaxZ, Z)
    End Sub
    Function ToPoint3D() As sPoint3D
        Return New sPoint3D(X, Y, Z)
    End Function
End Class
<ComClass()> Public Class cSAPPoints
    ''' <summary>
    ''' Indexing goes straight to List, so it is zero-based and throws for an index outside 0 to
    ''' Count - 1.
    ''' </summary>
    Private mList As New List(Of cSAPPoint)
    Sub Add(ByVal inObj As cSAPPoint)
        mList.Add(inObj)
    End Sub
    Function Count() As Integer
        Return mList.Count
    End Function
    Default ReadOnly Property Item(ByVal Index As Integer) As cSAPPoint
        Get
            Return mList(Index)
        End Get
    End Property
End Class
<ComClass()> Public Class cSAPFrame
    Private mName As String
    Private mXSname As String, mMaterialID As String
    Private mKspring As Double
    Private mStartXs As cSAPFrameSection, mEndXs As cSAPFrameSection

    ''' <summary>
    ''' The ends are kept by reference. Frames built from the same cSAPPoint share it, so Move on
    ''' each of two such frames shifts the shared end twice, and the X1..Z2 setters on one frame
    ''' move the other frame too.
    ''' </summary>
    Public Pt1 As cSAPPoint, Pt2 As cSAPPoint
    ''' <summary>
    ''' Groups is never created here and stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Groups As List(Of String)

    ''' <summary>
    ''' Pt1, Pt2 and both sections stay Nothing, and they must be set before the geometry members or
    ''' X1..Z2 are used.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' Both ends point to one section object, so editing it through StartXs also changes what EndXs
    ''' returns.
    ''' </summary>
    Sub New(ByVal inPt1 As cSAPPoint, ByVal inPt2 As cSAPPoint, ByVal inStartXs As cSAPFrameSection)
        Pt1 = inPt1 : Pt2 = inPt2 : mStartXs = inStartXs : mEndXs = inStartXs
    End Sub
    Sub New(ByVal inPt1 As cSAPPoint, ByVal inPt2 As cSAPPoint, ByVal inStartXs As cSAPFrameSection, ByVal inEndXs As cSAPFrameSection)
        Pt1 = inPt1 : Pt2 = inPt2 : mStartXs = inStartXs : mEndXs = inEndXs
    End Sub
    Function IsNonPrismatic() As Boolean
        If StartXs.Compare(StartXs, EndXs) = 0 Then Return False Else Return True
    End Function
    Sub Transform(ByVal inMat As sMatrix)
        Pt1.Transform(inMat)
        Pt2.Transform(inMat)
    End Sub
    Sub Move(ByVal inDx As Double, ByVal inDy As Double, ByVal inDz As Double)
        Pt1.Move(inDx, inDy, inDz)
        Pt2.Move(inDx, inDy, inDz)
    End Sub
    ''' <summary>
    ''' The model ID is the parent ID, a bar, then the frame name; for example, parent Model and
    ''' name F1 give Model|F1. Triangles go in as one indexed mesh using the display fill colour or
    ''' per-point colours, and lines go in using the display line colour. The method returns True
    ''' whenever it finishes.
    ''' </summary>
    Function UpdateDisplay(ByVal inDx As cGraphicsDX, ByVal inDxModels As cGraphicsModelCollection, ByVal inParentID As String, ByVal inDispSetting As cDisplaySettings) As Boolean
        Dim tParID As String = inParentID & "|" & mName
        Dim tMesh As cGMEntities = GetGeometicMesh(inDispSetting)
        Dim tTris As cGMEntities = tMesh.GetEntities(eGeomEntityTypes.gmeTriangle)
        Dim tLins As cGMEntities = tMesh.GetEntities(eGeomEntityTypes.gmeLine)
        Dim tDiso As cObjDisplayOpt = inDispSetting.GetObjectDisplayProps(System.Drawing.Color.Gray, System.Drawing.Color.Red)
        Dim uPointColor As Boolean = inDispSetting.UsePointColors
        Dim useDevCors As Boolean = inDispSetting.UseDevelopedCords
        Dim tFillClr As Integer = tDiso.FillColor.ToArgb
        Dim tLineClr As Integer = tDiso.LineColor.ToArgb
        Dim tMod As New cGraphicsModel(tParID, inDx.m_D3DDev)
        AddTrianglesToDXModelMesh(tMod, tTris, tFillClr, uPointColor, True)
        AddLinesToDXModel(tMod, tLins, tLineClr, False, True)
        inDx.GraphicsObjects.Models.Add(tMod)
        Return True
    End Function
    ''' <summary>
    ''' Draws the member as a cylinder of fixed radius 0.2 between the two ends, whatever StartXs
    ''' and EndXs hold, and assigns light blue to the mesh before returning it.
    ''' </summary>
    Function GetGeometicMesh(ByVal inDS As cDisplaySettings) As cGMEntities
        Dim tR As Double = 0.2
        Dim cyn As New sCylinder(tR, Pt1.ToPoint3D, Pt2.ToPoint3D)
        Dim tGeom As cGMEntities = cyn.GetGlobalMesh(inDS.MeshPrefs, 0, 0)
        tGeom.AssignColor(System.Drawing.Color.LightBlue.ToArgb)
        Return tGeom
    End Function
    ''' <summary>
    ''' Because inB is passed ByRef through both calls, the second end widens the box already
    ''' widened by the first.
    ''' </summary>
    Sub UpdateBounds(ByRef inB As sBounds3D)
        Pt1.UpdateBounds(inB)
        Pt2.UpdateBounds(inB)
    End Sub
    Public Property StartXs() As cSAPFrameSection
        Get
            Return mStartXs
        End Get
        Set(ByVal value As cSAPFrameSection)
            mStartXs = value
        End Set
    End Property
    Public Property EndXs() As cSAPFrameSection
        Get
            Return mEndXs
        End Get
        Set(ByVal value As cSAPFrameSection)
            mEndXs = value
        End Set
    End Property
    ''' <summary>
    ''' X1 through Z2 read and write the end points directly, so they throw when Pt1 or Pt2 is
    ''' Nothing.
    ''' </summary>
    Public Property X1() As Double
        Get
            Return Pt1.X
        End Get
        Set(ByVal value As Double)
            Pt1.X = value
        End Set
    End Property
    Public Property Y1() As Double
        Get
            Return Pt1.Y
        End Get
        Set(ByVal value As Double)
            Pt1.Y = value
        End Set
    End Property
    Public Property Z1() As Double
        Get
            Return Pt1.Z
        End Get
        Set(ByVal value As Double)
            Pt1.Z = value
        End Set
    End Property
    Public Property X2() As Double
        Get
            Return Pt2.X
        End Get
        Set(ByVal value As Double)
            Pt2.X = value
        End Set
    End Property
    Public Property Y2() As Double
        Get
            Return Pt2.Y
        End Get
        Set(ByVal value As Double)
            Pt2.Y = value
        End Set
    End Property
    Public Property Z2() As Double
        Get
            Return Pt2.Z
        End Get
        Set(ByVal value As Double)
            Pt2.Z = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property XSname() As String
        Get
            Return mXSname
        End Get
        Set(ByVal value As String)
            mXSname = value
        End Set
    End Property
    Public Property MaterialID() As String
        Get
            Return mMaterialID
        End Get
        Set(ByVal value As String)
            mMaterialID = value
        End Set
    End Property
    Public Property KSpring() As Double
        Get
            Return mKspring
        End Get
        Set(ByVal value As Double)
            mKspring = value
        End Set
    End Property
End Class
<ComClass()> Public Class cSAPFrames
    ''' <summary>
    ''' Works the same way as cSAPPoints: a zero-based list of frames kept in the order they were
    ''' added.
    ''' </summary>
    Private mList As New List(Of cSAPFrame)
    Sub Add(ByVal inObj As cSAPFrame)
        mList.Add(inObj)
    End Sub
    Function Count() As Integer
        Return mList.Count
    End Function
    Default ReadOnly Property Item(ByVal Index As Integer) As cSAPFrame
        Get
            Return mList(Index)
        End Get
    End Property
End Class
