Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh stand-in installation per test: data and program folders in a temporary folder,
''' named by both Zusi3 registry keys in a Mono registry folder of the test run.
''' </summary>
Public Class Installation
    Public ReadOnly Daten As String
    Public ReadOnly Programm As String

    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "ZusiTestRegistry" & Process.GetCurrentProcess().Id))
        Dim wurzel As String = Path.Combine(Path.GetTempPath(), "ZusiTest" & Guid.NewGuid().ToString("N"))
        Daten = Directory.CreateDirectory(Path.Combine(wurzel, "Daten")).FullName
        Programm = Directory.CreateDirectory(Path.Combine(wurzel, "Programm")).FullName
        For Each key As String In {"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3"}
            Registry.SetValue(key, "DatenVerzeichnis", Daten)
            Registry.SetValue(key, "ZusiVerzeichnis", Programm)
        Next
    End Sub

    ''' <summary>A scenery or signal model with these animations.</summary>
    Public Shared Function Modell(ParamArray animationen As String()) As String
        Return <Zusi><Landschaft><%= From a In animationen Select <Animation AniBeschreibung=<%= a %>/> %></Landschaft></Zusi>.ToString()
    End Function

    ''' <summary>Writes a file below the data folder, the path given with backslashes.</summary>
    Public Function Schreibe(relativ As String, inhalt As String) As String
        Dim ziel As String = Path.Combine(Daten, relativ.Replace("\", "/"))
        Directory.CreateDirectory(Path.GetDirectoryName(ziel))
        File.WriteAllText(ziel, inhalt)
        Return ziel
    End Function

    Public Function Lies(relativ As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.Load(Path.Combine(Daten, relativ.Replace("\", "/")))
        Return doc
    End Function

    ''' <summary>
    ''' Runs one of Form1's (or another form's) private handlers. Every message box or modal
    ''' dialog it shows is recorded and answered by antwort (OK when Nothing).
    ''' </summary>
    Public Shared Function Klicke(form As Form, handler As String, Optional antwort As Func(Of Form, String, DialogResult) = Nothing) As List(Of String)
        Dim methode As MethodInfo = form.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        Return Beantworte(Sub() methode.Invoke(form, {form, EventArgs.Empty}), antwort)
    End Function

    Public Shared Function Beantworte(aktion As Action, Optional antwort As Func(Of Form, String, DialogResult) = Nothing) As List(Of String)
        Dim texte As New List(Of String)
        Dim gesehen As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If Not f.Modal OrElse Not f.Visible OrElse gesehen.Contains(f) Then Continue For
                    gesehen.Add(f)
                    Dim feld As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    Dim text As String = If(feld Is Nothing, f.Text, CStr(feld.GetValue(f)))
                    texte.Add(text)
                    f.DialogResult = If(antwort Is Nothing, DialogResult.OK, antwort(f, text))
                Next
            End Sub
        timer.Start()
        Try
            aktion()
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return texte
    End Function
    ''' <summary>Clicks a Form1 button that shows a form, lets it come up and returns it.</summary>
    Public Shared Function Oeffne(Of T As Form)(handler As String) As T
        Using form As New Form1()
            Klicke(form, handler)
        End Using
        For i As Integer = 1 To 10
            Application.DoEvents()
        Next
        Return Application.OpenForms.OfType(Of T)().Single()
    End Function
End Class
