' A single call that puts up the device's welcome screen.
Namespace PaymentEngine
Friend Interface IDevice_Welcome
    Sub ShowWelcomeScreen()
End Interface
End Namespace
