Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.Units

''' <summary>
''' Runs in the licensed collection, so the gate is open.
''' </summary>
<Collection("Licensed")>
Public Class ResourceTests

  <Fact>
  Public Sub EnumDescriptionAndUnitNameComeFromTheStringTable()
    ' Expected texts follow the string table's entries; changing those entries breaks this test.
    Assert.Equal("Direction Vector (Down)", LocalizableDescriptionAttribute.GetEnumDescription(VectorDirection.Down))
    Assert.Equal("m", Length.getName(Length.Unit.Meters))
  End Sub

End Class
