' Signature for a function that builds a Page from a given UiServiceSession.
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Ui

Namespace Services
Friend Delegate Function UiServicePageCreatorDelegate(ByVal pSession As UiServiceSession) As Page
End Namespace
