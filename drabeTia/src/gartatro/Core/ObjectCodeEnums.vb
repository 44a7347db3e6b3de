' Declares the key names and the value sets they take; eValuesFlag bits combine with Or, the other
' enums hold one choice each.
Namespace gartatro.Core
Friend Enum eKeyNames
  Flag
  Owner
  OutputName
  ''' <summary>
  ''' Numbering jumps to 10, so Trim is 11, ExtendByLength 12 and CurveSide 13.
  ''' </summary>
  BooleanType = 10
  Trim
  ExtendByLength
  CurveSide
End Enum

<Flags>
Friend Enum eValuesFlag
  Unset
  ''' <summary>
  ''' Bits start at 2, so the value 1 is never assigned.
  ''' </summary>
  SplitBoolean = 1 << 1
  OtherBoolean = 1 << 2
  Part = 1 << 3
  Stock = 1 << 4
  WorkPlane = 1 << 5
  MillCrv = 1 << 6
  MillSrf = 1 << 7
  DrillDepth = 1 << 8
End Enum

Friend Enum eValuesBooleanType
  Unset
  BooleanIntersection
  BooleanDifference
  BooleanUnion
End Enum

Friend Enum eValuesCurveSide
  ''' <summary>
  ''' Unset is -1, which leaves Inside at 0.
  ''' </summary>
  Unset = -1
  Inside = 0
  Outside = 1
End Enum
End Namespace
