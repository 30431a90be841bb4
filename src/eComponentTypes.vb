Imports System.ComponentModel

' Combo index = enum value: fPipingMain casts the selected index, so the values run 0..n in this order.

Public Enum eComponentCategories
    ''' <summary>
    ''' The Description text is the display label. Components set m_Category to one of these
    ''' members, so each plate class falls under PlatesRect or PlatesCircular.
    ''' </summary>
    <Description("Pipes")> Pipes
    <Description("Tubes")> Tubes
    <Description("Rectangular Plates")> PlatesRect
    <Description("Circular Plates")> PlatesCircular
    <Description("Transitions")> Transitions
    <Description("Connections")> Connections
End Enum

''' <summary>
''' The values run PipeStraight = 0 through PipeBentSharply = 4.
''' </summary>
Public Enum eComponentPipes
    <Description("Straight Pipe")> PipeStraight
    <Description("Arc Bent Pipe")> PipeBentArc
    <Description("Single U-Bend Pipe")> PipeSingleUBend
    <Description("Unequal S-Bend Pipe")> PipeUnequalSBend
    <Description("Sharply Bent Pipe")> PipeBentSharply
End Enum

Public Enum eComponentTubes
    <Description("Straight Tube")> TubeStraight
    <Description("Sharply Bent Tube")> TubeBentSharply
End Enum

''' <summary>
''' Members are used through ToString as a component's default Name. For example,
''' cPlateRectangleHoleCircle takes the name "PlateRectangleHoleCircle", so renaming a member
''' changes the default names.
''' </summary>
Public Enum eComponentPlatesRectangular
    <Description("Rectangular Plate")> PlateRectangle
    <Description("Rectangular Plate with Circular Hole")> PlateRectangleHoleCircle
    <Description("Rectangular Plate with Rectangular Hole")> PlateRectangleHoleRectangle
End Enum

Public Enum eComponentPlatesCircular
    <Description("Circular Plate")> PlateCircle
    <Description("Circular Plate with Circular Hole")> PlateCircleHoleCircle
    <Description("Circular Plate with Rectangular Hole")> PlateCircleHoleRectangle
End Enum

''' <summary>
''' cTransitionPipePipe takes its default Name from this single member.
''' </summary>
Public Enum eComponentTransitions
    <Description("Pipe to Pipe Transition")> TransitionPipePipe
End Enum

''' <summary>
''' The values run ConnectionPipeRectPlate = 0 through ConnectionPipePipe2 = 2.
''' </summary>
Public Enum eComponentConnections
    <Description("Pipe to Rectangular Plate")> ConnectionPipeRectPlate
    <Description("Pipe to Circular Plate")> ConnectionPipeCirclePlate
    <Description("Pipe to Pipe")> ConnectionPipePipe2
End Enum
