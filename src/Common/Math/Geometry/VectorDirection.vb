' Names a vector's direction as up, down, one of four compass points, or a custom angle; each
' member carries a resource key for its localized description.
Imports ZaltaLor.Common.Math

Namespace Common.Math.Geometry


    Public Enum VectorDirection
        <LocalizableDescription("str_VECTOR_UP")> Up
        <LocalizableDescription("str_VECTOR_DOWN")> Down
        <LocalizableDescription("str_VECTOR_EAST")> East
        <LocalizableDescription("str_VECTOR_WEST")> West
        <LocalizableDescription("str_VECTOR_NORTH")> North
        <LocalizableDescription("str_VECTOR_SOUTH")> South
        <LocalizableDescription("str_vector_custom_angle")> CustomAngle
    End Enum
End Namespace
