''' <summary>The rules the jobs rest on, through devUC.Device.</summary>
Public Class RuleTests

    ''' <summary>Exposes the device's own DigitsOnly.</summary>
    Private Class DigitsDevice
        Inherits devUC.Device
        Public Function Digits(ByVal sText As String, ByVal bAllowSpace As Boolean) As String
            Return DigitsOnly(sText, bAllowSpace)
        End Function
    End Class

    <Fact>
    Public Sub ValidateDestinationStyleOnlyTellsShortNumbersInvalidAndEmpty()
        Dim Device As New devUC.Device
        Assert.Equal(ValidationResult.ShortNumber, Device.ValidateDestination("1234", True))
        Assert.Equal(ValidationResult.Invalid, Device.ValidateDestination("a@b", True))
        Assert.Equal(ValidationResult.Allowed, Device.ValidateDestination("", True))
        Assert.Equal(ValidationResult.Number, Device.ValidateDestination("12", True))
        Assert.Equal(ValidationResult.Number, Device.ValidateDestination("123456", True))
        Assert.Equal(ValidationResult.Number, Device.ValidateDestination("+49 89", True))
    End Sub

    <Fact>
    Public Sub DigitsOnlyKeepsDialableCharactersAndSpacesOnlyWhenAllowed()
        Dim Device As New DigitsDevice
        Assert.Equal("5551234567", Device.Digits("(555) 123-4567", False))
        Assert.Equal("(555) 1234567", Device.Digits("(555) 123-4567", True))
        Assert.Equal("*21#", Device.Digits("*21# ", False))
        Assert.Equal("12 34", Device.Digits("  12   34", True))
    End Sub
End Class
