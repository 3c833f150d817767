Imports SAPbobsCOM
Imports IXVINOR_ClassLib.Objets
Imports SAPbouiCOM
Imports System.Windows.Forms

Partial Public Class SBOTools
    Partial Public Class DI

        Partial Public Class UserFields

        End Class

    End Class
End Class
