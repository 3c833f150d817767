''' <summary>
''' Guide d'utilisation du programme, ouvert par le menu principal : un texte court qui présente
''' chacun de ses écrans.
''' </summary>
Public Class frmGuide

  ''' <summary>
  ''' The guide is one constant whose lines are joined with vbCrLf, so every line break in the
  ''' displayed text comes from those joins, and the doubled quotes produce literal quotes around
  ''' the /setparm value. The closing command-line line repeats the switches that ParseCommand in
  ''' CrystalBox_Viewer recognizes, and the export extensions that ExportReport handles (xls2
  ''' becomes xlsx; csv goes through the engine). Adding a switch there does not update this text,
  ''' so both places need changing together.
  ''' </summary>
  Private Const GuideText As String =
    "B1-CrystalBox" & vbCrLf &
    "=============" & vbCrLf & vbCrLf &
    "MENU PRINCIPAL" & vbCrLf &
    "- Consulter un état : choisir un fichier .rpt ; l'état s'ouvre à l'écran, avec la connexion des Paramètres, et peut y être imprimé." & vbCrLf &
    "- Planifier... : ouvre le planificateur des exports (voir plus bas)." & vbCrLf &
    "- Paramètres... : réglages du programme (voir plus bas)." & vbCrLf &
    "- Guide d'utilisation... : ce guide. A Propos... : version du programme." & vbCrLf & vbCrLf &
    "PARAMETRES" & vbCrLf &
    "- Onglet Connexion base de données : mode par défaut des états (MSSQL, B1A, B1H) et, si la case est cochée, serveur, login, mot de passe et base qui remplacent ceux enregistrés dans les états (ou l'authentification windows)." & vbCrLf &
    "- Onglet Envoi d'email : serveur SMTP (SSL/TLS, authentification), expéditeur et format des états envoyés par défaut. Le bouton Tester envoie un email de test à l'adresse demandée." & vbCrLf & vbCrLf &
    "PLANIFICATEUR" & vbCrLf &
    "L'arbre présente les tâches ; chaque tâche contient ses planifications et ses fichiers RPT, chaque fichier ses exports." & vbCrLf &
    "- Tâche : nom et délai d'exécution ; Nouveau, Enregistrer, Dupliquer, Supprimer." & vbCrLf &
    "- Planification : toutes les n heures ou minutes, ou une fois, chaque jour, chaque semaine (jours cochés) ou chaque mois (jour du mois) à l'heure donnée ; une séquence d'exports peut y être définie avec un délai entre chacun." & vbCrLf &
    "- Fichier RPT : chemin de l'état ; ses paramètres sont lus dans le fichier." & vbCrLf &
    "- Export : valeurs des paramètres de l'état ou requête SQL qui les donne (un export par ligne, alias $[0] ou $[Colonne]), connexion SAP et type, destinataires (utilisateurs SAP, emails externes ou requête SQL), expéditeur, sujet et corps du mail, format, dossier et nom du fichier ($date, $time), impression, pièces jointes, scripts après succès ou erreur et boucle d'erreurs. La case « si lignes » n'exporte l'état que s'il contient des lignes." & vbCrLf &
    "- Exécuter lance l'élément sélectionné, Exécuter tout lance toutes les tâches ; l'onglet Historique liste les exécutions d'un export (Actualiser)." & vbCrLf &
    "- Menus : connexion à la base de paramétrage, licence, email du service, exécution en thread, recherche dans l'arbre, démarrage et arrêt du service B1-CrystalBox." & vbCrLf & vbCrLf &
    "LIGNE DE COMMANDE D'UN EXPORT" & vbCrLf &
    "<fichier.rpt> /ifrow /mode:MSSQL|B1H|B1A /authwin /setlogin: /setpassword: /setserver: /setdb: /setparm:Nom=""valeur"" /exportto:<fichier.pdf|doc|xls|xls2|rtf|html|htm|csv> /mailto: /mailcc: /mailcci: /subject: /body:{{texte}} /mailfrom: /attachment:{{fichier}} /forcehtml /printto:<imprimante> /nb:<copies>"

  ''' <summary>
  ''' The text is assigned on each load of the form, so the guide always shows the constant exactly
  ''' as compiled, with no reading from settings or files.
  ''' </summary>
  Private Sub frmGuide_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    tGuide.Text = GuideText
    ' Placing the caret at position 0 keeps the view on the title line rather than wherever the
    ' selection sits after the long text is set.
    tGuide.SelectionStart = 0
  End Sub

End Class
