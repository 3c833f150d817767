''' <summary>
''' Paramètres e-mail du service : adresse du support (alertes) et adresse de l'expéditeur.
''' bParamsService_Click (frmPlanif) remplit les zones, puis enregistre dans "Config" sur OK.
''' </summary>
Public Class frmPromptMail

End Class
