' Rounds a measurement to a set number of decimal places chosen by its unit.
Imports CalleTro.DigitalFactory.iPCP.Enums

Public Class UnitModels
    Shared Function DataUnit(unitName As UnitName, data As Double) As Double
        Dim result As Double
        ' Temperature 23.456 becomes 23.5. Math.Round rounds halves to even, so Humidity 2.5
        ' becomes 2. A unit not listed returns 0.
        Select Case unitName
            Case UnitName.None
                result = Math.Round(data, 2)
            Case UnitName.Conductivity
                result = Math.Round(data, 0)
            Case UnitName.Temperature
                result = Math.Round(data, 1)
            Case UnitName.Humidity
                result = Math.Round(data, 0)
            Case UnitName.Power, UnitName.kilowatt_hour
                result = Math.Round(data, 2)
        End Select
        Return result
    End Function
End Class
