Imports System.Text.Json
Imports edu.obrelia.zalbemex.license.licensing
Imports Xunit

Public Class LicensingTests

    <Fact>
    Public Sub ActivationRequestUsesTheServerFieldNamesAndResponseMayOmitGrace()
        Dim json = JsonSerializer.Serialize(New ActivateRequest With {.Name = "Ann", .LicenseKey = "K", .MachineId = "M"})
        Assert.Contains("""name"":""Ann""", json)
        Assert.Contains("""license_key"":""K""", json)
        Assert.Contains("""machine_id"":""M""", json)
        Dim response = JsonSerializer.Deserialize(Of ActivateResponse)("{""token"":""t"",""license_expiry"":""2030-01-01""}")
        Assert.Equal("t", response.Token)
        Assert.Null(response.GracePeriodDays)
    End Sub

End Class
