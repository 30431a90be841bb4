' Pushes a structural model into SAP2000 through its API: shell section properties first, then
' area objects, then body constraints built from groups of points. One overload starts a new
' SAP2000 from its executable and builds a fresh model. Another attaches to a running instance and
' keeps its existing geometry, first lowering the merge tolerance below the shortest area edge.
' AddAreaObjects adds each area as a quad and, when SAP2000 refuses it, splits it into two
' triangles chosen with FindAngles and GetCoordinatesOfTwoTriangles.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ZENLELIX.NAUtil.Gr3D
Imports SharpDX

Public Class xSap2000Handler

    ''' <summary>
    ''' Does nothing unless the executable exists at the fixed path under Program Files. Properties
    ''' are created before areas so SetProperty can find them by name, and each constraint is
    ''' defined before points are assigned to it. With inExportAndExit set, SAP2000 is closed in
    ''' Finally, so this also happens when the export throws.
    ''' </summary>
    Public Shared Sub ExportToSAPModel(ByVal inModel As cSapModel, Optional inExportAndExit As Boolean = False)
        Dim sSAPExe As String = Path.Combine(Environment.GetEnvironmentVariable("PROGRAMFILES"), "Computers and Structures", "SAP2000 17", "SAP2000.exe")
        Dim asm As Assembly = Nothing

        Dim SapModel As SAP2000v18.cSapModel = Nothing
        Dim bUserSupplied() As Boolean = Nothing
        Dim ret As Long
        Dim SAPObject As SAP2000v18.cOAPI = Nothing
        Dim tLfact As Double
        Dim CoincTol_Mod As Double

        If File.Exists(sSAPExe) Then
            asm = System.Reflection.Assembly.LoadFrom(sSAPExe)
            Try
                'Start SAP2000 passing the path to the new model
                SAPObject = asm.CreateInstance("ZENLELIX.SAP2000.API.SapObject")
                ' Starts in kip-in-F, the same units passed to InitializeNewModel below.
                SAPObject.ApplicationStart(SAP2000v18.eUnits.kip_in_F, True, "")

                'Get a reference to Current model
                SapModel = SAPObject.SapModel
                ret = SapModel.InitializeNewModel(SAP2000v18.eUnits.kip_in_F)

                ' A factor of 1 leaves every coordinate unscaled; AddAreaObjects multiplies each
                ' one by it.
                tLfact = 1.0

                CoincTol_Mod = 0
                SapModel.GetMergeTol(CoincTol_Mod)
                ' NewBlank follows initialization, giving an empty model for the properties and
                ' areas that come next.
                ret = SapModel.File.NewBlank()


                For Each myAreaProp As cSAPAreaProp In inModel.AreaProps()
                    ret = SapModel.PropArea.SetShell(myAreaProp.Name, myAreaProp.ShellType, myAreaProp.MatProp, myAreaProp.MatAng, myAreaProp.Thickness, myAreaProp.Bending, -1, "", "")
                Next

                AddAreaObjects(inModel, SapModel, tLfact)

                ' Six flags, all True, so each body constraint ties all six degrees of freedom of
                ' its points.
                ReDim bUserSupplied(5)

                For i = 0 To 5
                    bUserSupplied(i) = True
                Next
                Dim zenlelixNullName As String = ""

                'Add all the constraints
                For i = 0 To inModel.Constraints.Count - 1
                    ' Names follow list position: group 0 is "C0", group 1 is "C1".
                    Dim constraintName As String = "C" + i.ToString()
                    SapModel.ConstraintDef.SetBody(constraintName, bUserSupplied, "Global")
                    For j = 0 To inModel.Constraints(i).Points.Count - 1
                        Dim pnt As sPoint3D = inModel.Constraints(i).Points.Item(j)
                        ' zenlelixNullName is passed by reference and receives the name SAP2000 gives
                        ' the new point. SetConstraint then uses that name.
                        SapModel.PointObj.AddCartesian(pnt.X, pnt.Y, pnt.Z, zenlelixNullName, "", "Global")
                        SapModel.PointObj.SetConstraint(zenlelixNullName, constraintName, SAP2000v18.eItemType.Objects)
                    Next j
                Next i

                SapModel.View.RefreshView()

            Catch ex As Exception
                Throw ex
            Finally
                If inExportAndExit Then
                    SAPObject.ApplicationExit(True)
                    SAPObject = Nothing
                    SapModel = Nothing
                End If


            End Try
        End If
    End Sub

    Public Shared Sub ExportToSAPModel(ByVal inModel As cModelForSAP, Optional inExportAndExit As Boolean = False)

        Dim asm = Assembly.LoadFrom("C:\DevelTFS\SAP2000-ZenleLixBridge\Main\Main\SAP2000\bin\x86\Debug-ZenleLixBridge\ZenleLixBridge.exe")

    End Sub

    ''' <summary>
    ''' Attaches to a SAP2000 already registered as a running COM object instead of starting one, so
    ''' the export adds to the model that is open. A new blank model is made only when that model
    ''' has no points. SAP2000DataBaseUnits is an integer code turned into units by GetSap2000Units.
    ''' </summary>
    Public Shared Sub ExportToSAPModel(ByVal inModel As cSapModel, ByVal ProcessName As String, ByVal ProcessId As Integer, ByVal SAP2000DataBaseUnits As Integer, Optional inExportAndExit As Boolean = False)

        ' GetProcessById throws ArgumentException when no process has this id, before SAP2000 is
        ' touched.
        Dim p As Process = Process.GetProcessById(ProcessId)
        Dim ModelFileName As String = String.Empty

        Dim SapModel As SAP2000v18.cSapModel
        Dim bUserSupplied() As Boolean = Nothing
        Dim ret As Long
        Dim SAPObject As SAP2000v18.cOAPI = Nothing
        Dim tLfact As Double
        Dim CoincTol_Mod As Double
        Dim CoincTol As Double

        Try
            SAPObject = Marshal.GetActiveObject("ZENLELIX.SAP2000.API.SapObject")
            If SAPObject Is Nothing Then
                MsgBox("Unable to create SAPObject")
                Exit Sub
            End If

            'Get a reference to Current model
            SapModel = SAPObject.SapModel
            Dim myUnits As SAP2000v18.eUnits = GetSap2000Units(SAP2000DataBaseUnits)
            If SapModel.PointObj.Count = 0 Then
                ret = SapModel.InitializeNewModel(myUnits)
            End If

            tLfact = 1.0

            'the following code gets the current merge tolerance and captures the change in data units
            'if conversion factor is applied (tLfact changes fron meters to lb_in_F for example)
            CoincTol_Mod = 0
            SapModel.GetMergeTol(CoincTol_Mod)
            ' Starts from the model's tolerance and returns any shorter area edge; e.g. tolerance
            ' 0.1 and a 0.06 edge give 0.06.
            CoincTol = FindMergeTolFromCurrentModel(CoincTol_Mod, inModel, tLfact)
            ' Setting three quarters of the shortest edge keeps the tolerance below it, so the two
            ' ends of that edge stay separate points; e.g. 0.06 becomes 0.045. If no edge is
            ' shorter, the setting is left as it was.
            If CoincTol < CoincTol_Mod Then SapModel.SetMergeTol(CoincTol * 0.75)
            ' A model that already has points keeps them: NewBlank runs only when it is empty.
            If SapModel.PointObj.Count() = 0 Then ret = SapModel.File.NewBlank()


            For Each myAreaProp As cSAPAreaProp In inModel.AreaProps()
                ret = SapModel.PropArea.SetShell(myAreaProp.Name, myAreaProp.ShellType, myAreaProp.MatProp, myAreaProp.MatAng, myAreaProp.Thickness, myAreaProp.Bending, -1, "", "")
            Next

            AddAreaObjects(inModel, SapModel, tLfact)

            ReDim bUserSupplied(5)

            For i = 0 To 5
                bUserSupplied(i) = True
            Next
            Dim zenlelixNullName As String = ""

            'Add all the constraints
            For i = 0 To inModel.Constraints.Count - 1
                Dim constraintName As String = "C" + i.ToString()
                SapModel.ConstraintDef.SetBody(constraintName, bUserSupplied, "Global")
                For j = 0 To inModel.Constraints(i).Points.Count - 1
                    Dim pnt As sPoint3D = inModel.Constraints(i).Points.Item(j)
                    SapModel.PointObj.AddCartesian(pnt.X, pnt.Y, pnt.Z, zenlelixNullName, "", "Global")
                    SapModel.PointObj.SetConstraint(zenlelixNullName, constraintName, SAP2000v18.eItemType.Objects)
                Next j
            Next i
            SapModel.View.RefreshView()

        Catch ex As Exception
            Throw ex
        Finally
            If inExportAndExit Then
                SAPObject.ApplicationExit(True)
                SAPObject = Nothing
                SapModel = Nothing
            End If


        End Try
    End Sub

    Public Shared Sub ExportToSAPModel(ByVal inModel As cModelForSAP, ByVal ProcessName As String, ByVal ProcessId As Integer, ByVal SAP2000DataBaseUnits As Integer, Optional inExportAndExit As Boolean = False)

    End Sub


    ''' <summary>
    ''' Returns the smaller of CurrentTol and the shortest edge of any area, with coordinates scaled
    ''' by tLfact; with no areas it returns CurrentTol. Points(0) is skipped: with five entries,
    ''' Points(1) to Points(4) fill slots 0 to 3, and the edges are 0-1, 1-2, 2-3 and 3-0, the last
    ''' wrapping back to slot 0.
    ''' </summary>
    Private Shared Function FindMergeTolFromCurrentModel(ByVal CurrentTol As Double, ByVal inModel As cSapModel, ByVal tLfact As Double) As Double

        Dim nxtDist As Double
        Dim nxtTol As Double

        nxtTol = CurrentTol
        For Each myArea As cSapArea In inModel.Areas
            Dim PntsX(4) As Double
            Dim PntsY(4) As Double
            Dim PntsZ(4) As Double

            '  Get the coordinates of the current object
            For pnt1 = 1 To myArea.Points.Length - 1
                PntsX(pnt1 - 1) = myArea.Points(pnt1).X * tLfact
                PntsY(pnt1 - 1) = myArea.Points(pnt1).Y * tLfact
                PntsZ(pnt1 - 1) = myArea.Points(pnt1).Z * tLfact
            Next

            For pnt1 = 0 To myArea.Points.Length - 2
                Dim pnt2 As Integer = pnt1 + 1
                If pnt2 > myArea.Points.Length - 2 Then pnt2 = 0

                nxtDist = Math.Sqrt((PntsX(pnt1) - PntsX(pnt2)) ^ 2 + (PntsY(pnt1) - PntsY(pnt2)) ^ 2 + (PntsZ(pnt1) - PntsZ(pnt2)) ^ 2)
                If nxtDist < nxtTol Then nxtTol = nxtDist

            Next
        Next
        Return nxtTol
    End Function

    ''' <summary>
    ''' Same search over Shells, driven by NumberPoints: Points(1) to Points(NumberPoints) fill
    ''' slots 0 to NumberPoints-1, and the last edge wraps to slot 0. A shell with no points adds no
    ''' edge; one with a single point measures it against itself, giving distance 0.
    ''' </summary>
    Private Shared Function FindMergeTolFromCurrentModel(ByVal CurrentTol As Double, ByVal inModel As cModelForSAP, ByVal tLfact As Double) As Double

        Dim nxtDist As Double
        Dim nxtTol As Double

        nxtTol = CurrentTol
        For i As Integer = 0 To inModel.Shells.Count - 1
            Dim PntsX() As Double = Nothing
            Dim PntsY() As Double = Nothing
            Dim PntsZ() As Double = Nothing

            Dim myArea As cSAPShell = inModel.Shells(i)
            ReDim PntsX(0)
            ReDim PntsY(0)
            ReDim PntsZ(0)
            ' Arrays stay one slot long when the shell has no points, so the loops below do not
            ' run.
            If myArea.NumberPoints > 0 Then
                ReDim PntsX(myArea.NumberPoints)
                ReDim PntsY(myArea.NumberPoints)
                ReDim PntsZ(myArea.NumberPoints)
            End If
            '  Get the coordinates of the current object
            For pnt1 = 1 To myArea.NumberPoints
                PntsX(pnt1 - 1) = myArea.Points(pnt1).X * tLfact
                PntsY(pnt1 - 1) = myArea.Points(pnt1).Y * tLfact
                PntsZ(pnt1 - 1) = myArea.Points(pnt1).Z * tLfact
            Next

            For pnt1 = 0 To myArea.NumberPoints - 1
                Dim pnt2 As Integer = pnt1 + 1
                If pnt2 > myArea.NumberPoints - 1 Then pnt2 = 0

                nxtDist = Math.Sqrt((PntsX(pnt1) - PntsX(pnt2)) ^ 2 + (PntsY(pnt1) - PntsY(pnt2)) ^ 2 + (PntsZ(pnt1) - PntsZ(pnt2)) ^ 2)
                If nxtDist < nxtTol Then nxtTol = nxtDist

            Next
            myArea = Nothing
        Next
        Return nxtTol
    End Function

    ''' <summary>
    ''' Adds each area as a four-point object using Points(1) to Points(4) scaled by inLfact, then
    ''' assigns the area's property by name. If SAP2000 refuses the quad, the same corners are split
    ''' into two triangles, which are added and assigned one by one.
    ''' </summary>
    Private Shared Sub AddAreaObjects(ByVal inModel As cSapModel, ByVal inSapModel As SAP2000v18.cSapModel, ByVal inLfact As Double)

        Dim iNumPnts As Integer

        For Each mySapArea As cSapArea In inModel.Areas
            Dim PntsX(4) As Double
            Dim PntsY(4) As Double
            Dim PntsZ(4) As Double
            Dim areaName As String = String.Empty

            '  Get the coordinates of the current object
            For pnt1 = 1 To mySapArea.Points.Length - 1
                PntsX(pnt1 - 1) = mySapArea.Points(pnt1).X * inLfact
                PntsY(pnt1 - 1) = mySapArea.Points(pnt1).Y * inLfact
                PntsZ(pnt1 - 1) = mySapArea.Points(pnt1).Z * inLfact
            Next

            iNumPnts = inSapModel.AreaObj.Count()

            ' A quad counts as added only when the call returns 0 and the area count grew.
            ' areaName then holds the new area's name for SetProperty.
            If inSapModel.AreaObj.AddByCoord(4, PntsX, PntsY, PntsZ, areaName, "Default", "", "Global") = 0 AndAlso iNumPnts <> inSapModel.AreaObj.Count() Then
                inSapModel.AreaObj.SetProperty(areaName, mySapArea.AreaProp.Name)
            Else
                ' One-slot placeholders; GetCoordinatesOfTwoTriangles resizes them to three
                ' through ByRef.
                Dim triangleAngles(0) As Double
                Dim x1(0) As Double
                Dim y1(0) As Double
                Dim z1(0) As Double
                Dim x2(0) As Double
                Dim y2(0) As Double
                Dim z2(0) As Double

                Dim bReturnFlag As Boolean
                'loop through finding angles;  look for triangle
                triangleAngles = FindAngles(4, PntsX, PntsY, PntsZ)
                bReturnFlag = GetCoordinatesOfTwoTriangles(triangleAngles, PntsX, PntsY, PntsZ, x1, y1, z1, x2, y2, z2)
                If bReturnFlag Then
                    iNumPnts = inSapModel.AreaObj.Count
                    ' Each triangle is tested like the quad, needing return 0 and a grown count,
                    ' before its property is set; a refused first triangle does not stop the
                    ' second.
                    If inSapModel.AreaObj.AddByCoord(3, x1, y1, z1, areaName, "Default", "", "Global") = 0 Then
                        If iNumPnts <> inSapModel.AreaObj.Count Then
                            inSapModel.AreaObj.SetProperty(areaName, mySapArea.AreaProp.Name)
                        End If
                    End If

                    iNumPnts = inSapModel.AreaObj.Count
                    If inSapModel.AreaObj.AddByCoord(3, x2, y2, z2, areaName, "Default", "", "Global") = 0 Then
                        If iNumPnts <> inSapModel.AreaObj.Count Then
                            inSapModel.AreaObj.SetProperty(areaName, mySapArea.AreaProp.Name)
                        End If
                    End If
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the angle at each corner of a closed polygon in degrees, measured between the
    ''' previous and next corners; corner 0 uses the last corner as previous, and the last uses 0 as
    ''' next. The angle is acos of the dot product of the two unit vectors; e.g. corner (0,0,0) with
    ''' neighbours (0,1,0) and (1,0,0) gives acos 0, so 90.
    ''' </summary>
    Private Shared Function FindAngles(ByVal numpnts As Integer, ByVal x() As Double, ByVal y() As Double, ByVal z() As Double) As Double()
        Dim angles() As Double = New Double(numpnts - 1) {}

        For i As Integer = 0 To numpnts - 1
            Dim prevNode As Integer
            Dim thisNode As Integer
            Dim nextNode As Integer
            If i = 0 Then
                prevNode = numpnts - 1
                thisNode = i
                nextNode = i + 1
            ElseIf i = numpnts - 1 Then
                prevNode = i - 1
                thisNode = i
                nextNode = 0
            Else
                prevNode = i - 1
                thisNode = i
                nextNode = i + 1
            End If
            'The standard coordinate system is oriented CCW.  
            'The user coordinate system is oriented CW.  Use reversed arguments in vector to sap coordinates
            Dim toPrev As New SharpDX.Vector3(-(x(thisNode) - x(prevNode)), _
                                              -(y(thisNode) - y(prevNode)), _
                                              -(z(thisNode) - z(prevNode)))
            Dim toNext As New SharpDX.Vector3(-(x(thisNode) - x(nextNode)), _
                                                 -(y(thisNode) - y(nextNode)), _
                                                 -(z(thisNode) - z(nextNode)))
            ' Vector3 is a structure, so these are copies: normalizing them leaves toPrev and
            ' toNext at full length for the cross product.
            Dim unitToPrev As SharpDX.Vector3 = toPrev
            Dim unitToNext As SharpDX.Vector3 = toNext

            unitToPrev.Normalize()
            unitToNext.Normalize()

            Dim dotproduct As Single

            dotproduct = SharpDX.Vector3.Dot(unitToPrev, unitToNext)
            Dim lenToPrev As Single = unitToPrev.Length
            Dim lenToNext As Single = unitToNext.Length
            Dim NewAng As Single = Math.Acos(dotproduct)
            Dim xProduct As SharpDX.Vector3
            xProduct = SharpDX.Vector3.Cross(toPrev, toNext)

            If (lenToPrev * lenToNext * Math.Sin(NewAng)) < 0 Then
                NewAng = (2 * Math.PI) - NewAng
            End If
            angles(i) = NewAng * 180 / Math.PI

        Next

        Return angles

    End Function

    ''' <summary>
    ''' Sorts the angles ascending while carrying corner indices in na, so na(3) is the corner with
    ''' the largest angle. The first triangle is that corner and the two after it, and the second is
    ''' the two before it followed by it, so both share the diagonal from that corner to the
    ''' opposite one; e.g. largest at corner 1 gives (1,2,3) and (3,0,1). The caller's angles array
    ''' is sorted in place, and the result is always True.
    ''' </summary>
    Private Shared Function GetCoordinatesOfTwoTriangles(ByVal angles() As Double, _
            ByVal x() As Double, ByVal y() As Double, ByVal z() As Double, _
            ByRef x1() As Double, ByRef y1() As Double, ByRef z1() As Double, _
            ByRef x2() As Double, ByRef y2() As Double, ByRef z2() As Double) As Boolean
        'angles must pass in in degrees
        Dim na(3) As Integer
        For i As Integer = 0 To 3
            na(i) = i
        Next

        Array.Sort(angles, na)
        ReDim x1(2), y1(2), z1(2), x2(2), y2(2), z2(2)

        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        'Think of the two largest angles as being indicitive of the two sides of the larger angle, 
        'If neither of the two largest angle faces the others' side, then the other two sides
        'do not cross each other and the quad is concave along the short diagonal.  Solve triangles
        'Accordingly  
        i1 = na(3)
        ' Indices wrap modulo 4, so corner 3 is followed by 0, and below, 0 is preceded by 3.
        i2 = i1 + 1 : If i2 = 4 Then i2 = 0
        i3 = i2 + 1 : If i3 = 4 Then i3 = 0

        x1(0) = x(i1) : y1(0) = y(i1) : z1(0) = z(i1)
        x1(1) = x(i2) : y1(1) = y(i2) : z1(1) = z(i2)
        x1(2) = x(i3) : y1(2) = y(i3) : z1(2) = z(i3)

        i1 = na(3)
        i2 = i1 - 1 : If i2 = -1 Then i2 = 3
        i3 = i2 - 1 : If i3 = -1 Then i3 = 3
        x2(0) = x(i3) : y2(0) = y(i3) : z2(0) = z(i3)
        x2(1) = x(i2) : y2(1) = y(i2) : z2(1) = z(i2)
        x2(2) = x(i1) : y2(2) = y(i1) : z2(2) = z(i1)
        Return True
    End Function

    ''' <summary>
    ''' Maps integer codes 1 to 16 onto eUnits members; any other code reaches Return Nothing, which
    ''' converts to the enum's zero value.
    ''' </summary>
    Private Shared Function GetSap2000Units(ByVal SAP2000DataBaseUnits As Integer) As SAP2000v18.eUnits
        Select Case SAP2000DataBaseUnits
            Case 1
                Return SAP2000v18.eUnits.lb_in_F
            Case 2
                Return SAP2000v18.eUnits.lb_ft_F
            Case 3
                Return SAP2000v18.eUnits.kip_in_F
            Case 4
                Return SAP2000v18.eUnits.kip_ft_F
            Case 5
                Return SAP2000v18.eUnits.kN_mm_C
            Case 6
                Return SAP2000v18.eUnits.kN_m_C
            Case 7
                Return SAP2000v18.eUnits.kgf_mm_C
            Case 8
                Return SAP2000v18.eUnits.kgf_m_C
            Case 9
                Return SAP2000v18.eUnits.N_mm_C
            Case 10
                Return SAP2000v18.eUnits.N_m_C
            Case 11
                Return SAP2000v18.eUnits.Ton_mm_C
            Case 12
                Return SAP2000v18.eUnits.Ton_m_C
            Case 13
                Return SAP2000v18.eUnits.kN_cm_C
            Case 14
                Return SAP2000v18.eUnits.kgf_cm_C
            Case 15
                Return SAP2000v18.eUnits.N_cm_C
            Case 16
                Return SAP2000v18.eUnits.Ton_cm_C
        End Select
        Return Nothing

    End Function

End Class
