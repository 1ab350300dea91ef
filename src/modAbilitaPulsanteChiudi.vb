''' <summary>
''' Abilita o disabilita il pulsante chiudi della finestra. Without user32 here, the Windows Forms
''' API stands for it: the form shows no other title-bar button, so its ControlBox is the close button.
''' </summary>
Module modAbilitaPulsanteChiudi

    Public Sub EnableCloseButton(ByVal hWnd As Integer, ByVal Enable As Boolean)
        Dim Frm As Form = TryCast(Control.FromHandle(New IntPtr(hWnd)), Form)
        If Frm IsNot Nothing Then Frm.ControlBox = Enable
    End Sub

End Module
