''' <summary>The kind of a bridge part.</summary>
Public Enum BridgeObjectTypes
    None
    Deck
    Pylon
    Cable
End Enum

''' <summary>The display tags that pick a bridge part's colour.</summary>
Public Enum BridgeObjectDisplayTags
    None
    Beam
    Cable
    Deck
    Footing
    Pier
    Piles
    Pylon
End Enum

Public Enum BridgeTemplateTypes
    CableStayedTwoTowers
End Enum

Public Enum StayCablePatternTypes
    Harp
    Fan
End Enum

Public Enum StayCablePlanes
    [Single]
    [Double]
End Enum

Public Enum SectionShapes
    Rectanglular
End Enum

''' <summary>An object shown under a part in the property grid.</summary>
Public Class cSubProperyObject
End Class
