''' <summary>
''' Runs a four-step product update on a background worker and shows progress as icons on the form.
''' When the form loads, it points the arrow at step 1 and starts the worker. The worker reads five
''' command-line values: a folder, the version being searched for, the expected MSI version, the
''' expected MSP version, and a path to launch. It shows these values, installs the MSI and/or the
''' patch, and then starts the launch path. Each SetIconStep call marks the current step in mintStep
''' as done or failed and moves the arrow to the next step, so the number of calls in each branch
''' has to add up to four. When the work completes, the form shows any error and closes.
''' </summary>
Public Class DcNetUpdate
    Private Const mcstDcNetUpdateCode As String = "{E7C19C82-8A81-4263-B5BE-9DA00355EB38}"
    Private Const mcstDcNetInstalledProductName As String = "Document Client .NET"
    Private Const mcstCfgDcNetUpdate As String = "dcnetupd.txt"
    Private Const mcstMsiDcNet As String = "Document Client .NET.msi"
    Private Const mcstMspDcNet As String = "Document Client .NET.msp"
    ''' <summary>
    ''' Current step, from 1 to 4. It is only read or changed on the UI thread, because SetIconStep
    ''' marshals there before calling StepSuccessivo.
    ''' </summary>
    Private mintStep As Integer = 0

    ''' <summary>
    ''' Has the same signature as UiAggiornaVersioni, so BeginInvoke can pass the four strings to it
    ''' on the UI thread.
    ''' </summary>
    Public Delegate Sub UiVersioni(ByVal RicercaVersioni As String, ByVal Msi As String, ByVal Msp As String, ByVal Avvio As String)

    ' ** step successivo (spostamento freccia)
    Private Sub StepSuccessivo()
        mintStep += 1

        ' spostamento freccia
        Select Case mintStep
            ' Values above 4 match no case, so after the fourth SetIconStep (mintStep = 5) the
            ' arrow stays where it is.
            Case 1
                imgWork_1.Image = My.Resources.Freccia

            Case 2
                imgWork_2.Image = My.Resources.Freccia

            Case 3
                imgWork_3.Image = My.Resources.Freccia

            Case 4
                imgWork_4.Image = My.Resources.Freccia

        End Select

    End Sub

    '** inserisce nello step l'icona effettuata
    Private Sub SetIconStep(ByVal Success As Boolean)
        ' Called from the background work: the icons are set on the window's own thread.
        If Me.InvokeRequired Then
            ' Invoke waits until the icon is set and mintStep has moved on, so the worker's next
            ' step always marks the following icon.
            Me.Invoke(New Action(Of Boolean)(AddressOf SetIconStep), Success)
            Return
        End If

        If Success Then
            Select Case mintStep
                Case 1
                    imgWork_1.Image = My.Resources.Ok
                Case 2
                    imgWork_2.Image = My.Resources.Ok
                Case 3
                    imgWork_3.Image = My.Resources.Ok
                Case 4
                    imgWork_4.Image = My.Resources.Ok
            End Select
        Else
            Select Case mintStep
                Case 1
                    imgWork_1.Image = My.Resources.Errore
                Case 2
                    imgWork_2.Image = My.Resources.Errore
                Case 3
                    imgWork_3.Image = My.Resources.Errore
                Case 4
                    imgWork_4.Image = My.Resources.Errore
            End Select
        End If
        StepSuccessivo()
    End Sub

    ' ** True when Versione is newer than Rispetto, comparing each part as a number
    ' ("0001.0000.10000.0000" is newer than "0001.0000.9999.0000"). Other strings are compared as text.
    Private Function VersioneMaggiore(ByVal Versione As String, ByVal Rispetto As String) As Boolean
        Dim V1 As Version = Nothing
        Dim V2 As Version = Nothing

        ' Version.TryParse needs two to four numeric parts, so a single number such as "5" fails
        ' to parse and the text comparison is used instead.
        If Version.TryParse(Versione, V1) AndAlso Version.TryParse(Rispetto, V2) Then Return V1 > V2
        Return Versione > Rispetto
    End Function


    ' ** eventi
    Private Sub frmDcUpdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' ** disabilito il pulsante chiudi
        modAbilitaPulsanteChiudi.EnableCloseButton(Me.Handle, False)

        ' ** metto il numero di versione
        lblVersione.Text &= " " & My.Application.Info.Version.ToString

        ' Moves mintStep from 0 to 1 so the arrow is on the first step before the work starts.
        StepSuccessivo()

        BackgroundWorker.RunWorkerAsync()
    End Sub

    Private Sub BackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker.DoWork

        ' With any other number of arguments nothing is done, and the form closes straight away
        ' through RunWorkerCompleted.
        If My.Application.CommandLineArgs.Count = 5 Then

            ' The first argument is a folder, and the three fixed file names are joined to it with
            ' a backslash.
            Dim CfgDcNetUpdate As String = My.Application.CommandLineArgs(0) & "\" & mcstCfgDcNetUpdate
            Dim MsiDcNet As String = My.Application.CommandLineArgs(0) & "\" & mcstMsiDcNet
            Dim MspDcNet As String = My.Application.CommandLineArgs(0) & "\" & mcstMspDcNet

            Dim RicercaVersioni As String
            Dim Msieq As String
            Dim Mspeq As String
            Dim Avvio As String

            RicercaVersioni = My.Application.CommandLineArgs(1)
            Msieq = My.Application.CommandLineArgs(2)
            Mspeq = My.Application.CommandLineArgs(3)
            Avvio = My.Application.CommandLineArgs(4)

            ' aggiorno la UI per inserire le versioni lette
            Me.BeginInvoke(New UiVersioni(AddressOf UiAggiornaVersioni), RicercaVersioni, Msieq, Mspeq, mcstDcNetInstalledProductName)

            ' ricerca delle versioni completata con successo.
            SetIconStep(True)

            ' ** aggiorno msi ?
            ' verifico che l'Msi sia la versione che sto cercando e proseguo con il patch
            If VersioneMaggiore(Msieq, RicercaVersioni) Then
                ' Success counts only when the returned string exactly equals the expected MSI
                ' version.
                If WI.InstallaAggiornamento(mcstDcNetInstalledProductName, mcstDcNetUpdateCode, MsiDcNet) = Msieq Then
                    SetIconStep(True)

                    ' ** patch
                    If VersioneMaggiore(Mspeq, Msieq) Then
                        If WI.InstallaPatch(mcstDcNetInstalledProductName, mcstDcNetUpdateCode, MspDcNet) = Mspeq Then
                            SetIconStep(True)
                        Else
                            SetIconStep(False)

                        End If
                    Else
                        SetIconStep(False)
                    End If
                Else
                    SetIconStep(False)
                    ' The second call also marks the patch step as failed, so the arrow reaches
                    ' step 4 for the launch.
                    SetIconStep(False)
                End If
            Else ' aggiorno solo patch
                If VersioneMaggiore(Mspeq, RicercaVersioni) Then
                    ' The MSI is not installed on this path, so step 2 gets the error icon before
                    ' the patch is tried.
                    SetIconStep(False)


                    ' aggiornamento msp su versione precedente
                    If WI.InstallaPatch(mcstDcNetInstalledProductName, mcstDcNetUpdateCode, MspDcNet) = Mspeq Then
                        SetIconStep(True)
                    Else
                        SetIconStep(False)
                    End If
                Else
                    SetIconStep(False)
                    ' Neither package is newer than the searched version, so steps 2 and 3 are
                    ' both marked as failed.
                    SetIconStep(False)
                End If
            End If

            ' avvio dcnet
            If System.IO.File.Exists(Avvio) Then
                ' If Process.Start throws, the step-4 icon is not set and the exception reaches
                ' RunWorkerCompleted as e.Error.
                System.Diagnostics.Process.Start(Avvio)
                SetIconStep(True)
            Else
                SetIconStep(False)
            End If

        End If

    End Sub


    Private Sub BackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker.RunWorkerCompleted
        ' An error thrown by the work is shown before the form closes.
        If e.Error IsNot Nothing Then MessageBox.Show(e.Error.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        ' The close button was disabled on load, so this is how the form closes once the work
        ' ends.
        Close()
    End Sub


    Private Sub UiAggiornaVersioni(ByVal RicercaVersioni As String, ByVal Msi As String, ByVal Msp As String, ByVal Avvio As String)

        ' ** aggiorno la UI per inserire la versione locale

        lblRicercaVersioni.Text &= " " & RicercaVersioni
        lblMsi.Text &= " " & Msi
        lblMsp.Text &= " " & Msp
        lblAvvio.Text &= " " & Avvio
    End Sub

End Class
