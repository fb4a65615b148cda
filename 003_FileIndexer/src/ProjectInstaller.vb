Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' Installer del servizio.
''' Programmato dal codice: il servizio non ha una finestra di progettazione con componenti da trascinare.
''' Si installa con:  InstallUtil.exe FileIndexerService.exe
''' Si disinstalla con:  InstallUtil.exe /u FileIndexerService.exe
''' </summary>
<RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits Installer

    ''' <summary>
    ''' InstallUtil finds this class through RunInstaller(True). The ServiceName set below must
    ''' equal the one assigned in the service constructor, so the installed entry matches the
    ''' running service.
    ''' </summary>
    Public Sub New()
        ' Account del servizio: SistemaLocale.
        Dim installaProcesso As New ServiceProcessInstaller With {
            .Account = ServiceAccount.LocalSystem
        }

        ' Avvio automatico all'accensione della macchina, ritardato.
        Dim installaServizio As New ServiceInstaller With {
            .ServiceName = "FileIndexerService",
            .DisplayName = "FileIndexer - indicizzazione automatica",
            .Description = "Tiene aggiornato l'indice dei file sorvegliando le cartelle scelte in FileIndexer.",
            .StartType = ServiceStartMode.Automatic,
            .DelayedAutoStart = True
        }

        ' Both installers are needed: the process installer supplies the account, the service
        ' installer the service entry.
        Installers.Add(installaProcesso)
        Installers.Add(installaServizio)
    End Sub
End Class
