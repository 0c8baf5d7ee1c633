Imports CalleTro.DigitalFactory.iPCP
Imports CalleTro.DigitalFactory.iPCP.Enums

''' <summary>
''' Checks UnitModels.DataUnit's rounding per unit, with ties such as 2.5→2.0 and -3.25→-3.2, and
''' that the undefined unit value 9 yields 0.
''' </summary>
Public Class UnitModelsTests
    <Theory>
    <InlineData(UnitName.None, 12.3456, 12.35)>
    <InlineData(UnitName.Conductivity, 2.5, 2.0)>
    <InlineData(UnitName.Temperature, -3.25, -3.2)>
    <InlineData(UnitName.Humidity, 45.6, 46.0)>
    <InlineData(UnitName.Power, 1.234, 1.23)>
    <InlineData(9, 1.234, 0.0)>
    Public Sub DataUnitRoundsPerUnit(unit As UnitName, value As Double, expected As Double)
        Assert.Equal(expected, UnitModels.DataUnit(unit, value))
    End Sub
End Class
