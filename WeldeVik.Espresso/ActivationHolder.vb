''' <summary>Carries a background licence activation onto a pool thread (EspressoForm.LicenseRenewal).</summary>
Friend Class ActivationHolder

    Friend _activation As Xheo.Licensing.ActivateLicenseAsync

    Friend Sub InvokeActivation(ByVal interactive As Object)
        _activation.Activate(CBool(interactive))
    End Sub

End Class
