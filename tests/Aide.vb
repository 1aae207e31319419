Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Taps and drags as a finger makes them, answers to the modal screens a step opens, and a fresh
''' program folder with the device's contacts store beside the running program.
''' </summary>
Module Aide

    Public Const ContactsXml As String = "<Contacts>" &
        "<Contact><Oid>1</Oid><FileAs>Dupont, Jean</FileAs><FirstName>Jean</FirstName><MobileTelephoneNumber>06 12 34 56 78</MobileTelephoneNumber><BusinessTelephoneNumber>01-23-45-67-89</BusinessTelephoneNumber></Contact>" &
        "<Contact><Oid>2</Oid><FileAs>Martin, Claire</FileAs><HomeTelephoneNumber>+33 1 11 22 33 44</HomeTelephoneNumber></Contact>" &
        "<Contact><Oid>3</Oid><FileAs>Durand, Paul</FileAs></Contact>" &
        "<Contact><Oid>6</Oid><FileAs>Dubois, Anne</FileAs><FirstName>Anne</FirstName><LastName>Dubois</LastName><Home2TelephoneNumber>0155555555</Home2TelephoneNumber></Contact>" &
        "<Contact><Oid>5</Oid><FileAs>Zola, Emile</FileAs><MobileTelephoneNumber>0644444444</MobileTelephoneNumber></Contact>" &
        "</Contacts>"

    ''' <summary>
    ''' A new empty program folder; Contacts.xml and CallLog.xml go beside the running program.
    ''' </summary>
    Public Function NouveauDossier(Optional ByVal CallLog As String = Nothing) As String
        Dim wDossier As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(wDossier)
        ModPeCaller.AppPath = wDossier
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Contacts.xml"), ContactsXml)
        Dim wLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CallLog.xml")
        If CallLog Is Nothing Then File.Delete(wLog) Else File.WriteAllText(wLog, CallLog)
        Return wDossier
    End Function

    ''' <summary>
    ''' Shows a screen and lets it settle, as it has before a finger can reach it.
    ''' </summary>
    Public Sub Montrer(ByVal Forme As Form)
        Forme.Show()
        Application.DoEvents()
    End Sub

    Public Sub Souris(ByVal Forme As Control, ByVal Evenement As String, ByVal X As Integer, ByVal Y As Integer)
        Dim wMethode As MethodInfo = GetType(Control).GetMethod("On" & Evenement, BindingFlags.Instance Or BindingFlags.NonPublic)
        Try
            wMethode.Invoke(Forme, {New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)})
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    Public Sub Taper(ByVal Forme As Control, ByVal X As Integer, ByVal Y As Integer)
        Souris(Forme, "MouseDown", X, Y)
        Souris(Forme, "MouseUp", X, Y)
    End Sub

    Public Sub Glisser(ByVal Forme As Control, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer)
        Souris(Forme, "MouseDown", X1, Y1)
        Souris(Forme, "MouseMove", X2, Y2)
        Souris(Forme, "MouseUp", X2, Y2)
    End Sub

    Public Function Champ(ByVal Objet As Object, ByVal Nom As String) As Object
        Return Objet.GetType().GetField(Nom, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Objet)
    End Function

    ''' <summary>
    ''' Runs Action; each modal screen it opens, in turn, is handed to the next step.
    ''' </summary>
    Public Function Repondre(ByVal Action As Action, ByVal ParamArray Etapes() As Action(Of Form)) As Integer
        Dim wVues As New List(Of Form)
        Dim wFait As Integer
        Dim wErreur As Exception = Nothing
        Dim wTimer As New Timer With {.Interval = 200}
        AddHandler wTimer.Tick, Sub()
                                    If Application.OpenForms.Count = 0 Then Return
                                    Dim wHaut As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                                    ' Mono marks a screen modal and shows it before its Load has run (Form.IsLoaded).
                                    Dim wCharge As Boolean = GetType(Form).GetProperty("IsLoaded", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(wHaut)
                                    If Not wHaut.Modal Or Not wCharge Or wVues.Contains(wHaut) Or wFait = Etapes.Length Then Return
                                    wVues.Add(wHaut)
                                    wFait += 1
                                    ' Run from the queue, so that the timer goes on ticking in the screens the step opens.
                                    Dim wEtape As Action(Of Form) = Etapes(wFait - 1)
                                    wHaut.BeginInvoke(Sub()
                                                          Try
                                                              wEtape(wHaut)
                                                          Catch ex As Exception
                                                              If wErreur Is Nothing Then wErreur = ex
                                                              wVues.ForEach(Sub(f) f.Close())
                                                          End Try
                                                      End Sub)
                                End Sub
        wTimer.Start()
        Try
            Action()
        Finally
            wTimer.Dispose()
        End Try
        If wErreur IsNot Nothing Then Throw New Exception("Step failed", wErreur)
        Return wFait
    End Function

    ''' <summary>
    ''' Presses the button of a message box or dialog whose text is Texte.
    ''' </summary>
    Public Sub Presser(ByVal Forme As Form, ByVal Texte As String)
        For Each wBouton As Button In Tous(Forme).OfType(Of Button)()
            If wBouton.Text.Replace("&", "") = Texte Then wBouton.PerformClick() : Return
        Next
        Throw New InvalidOperationException("No button " & Texte)
    End Sub

    ''' <summary>
    ''' Picks a file in the file dialog as a user types its name and presses Open.
    ''' </summary>
    Public Sub Choisir(ByVal Dialogue As Form, ByVal Fichier As String)
        Tous(Dialogue).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Fichier
        Presser(Dialogue, "Open")
    End Sub

    ''' <summary>
    ''' Taps the centre of a hit rectangle, its X shifted by how far the board is scrolled.
    ''' </summary>
    Public Sub TaperTouche(ByVal Forme As Control, ByVal Touche As ModDessin.Touches, Optional ByVal Decalage As Integer = 0)
        Taper(Forme, Touche.X + Touche.Width \ 2 + Decalage, Touche.Y + Touche.Height \ 2)
    End Sub

    Public Function Tous(ByVal Parent As Control) As IEnumerable(Of Control)
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Tous(c)))
    End Function
End Module
