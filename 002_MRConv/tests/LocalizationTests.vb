Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Microsoft.Win32
Imports Xunit

Public Class LocalizationTests

    ''' <summary>
    ''' The language to load is read from this value under the current user; the test sets it and
    ''' deletes it afterwards.
    ''' </summary>
    Private Const LangKey As String = "HKEY_CURRENT_USER\SOFTWARE\Lantario Software\CustomOptions"

    <Fact>
    Public Sub LanguageFileEntriesAreParsed()
        ' The language file sits in Localization\ beside the program, as My.Application.Info sees it.
        Dim folder As String = Path.Combine(Path.GetDirectoryName(If(Assembly.GetEntryAssembly(), GetType(Localization).Assembly).Location), "Localization")
        ' The file name Testish.lng matches the language name written to the registry below, and
        ' the file is saved as UTF-16.
        Dim lngFile As String = Path.Combine(Directory.CreateDirectory(folder).FullName, "Testish.lng")
        ' Entries take the form <e>key<v>value</v></e>. A leading form tag is ignored, the first
        ' of two entries for one key wins, and line breaks around the key and value are trimmed.
        File.WriteAllText(lngFile,
            "<e><form=Main/>Open<v>Ouvrir</v></e>" & vbCrLf &
            "<e>Open<v>Second</v></e>" & vbCrLf &
            "<e>" & vbCrLf & "Convert" & vbCrLf & "<v>" & vbCrLf & "Convertir XLRISK" & vbCrLf & "</v></e>", Encoding.Unicode)
        Registry.SetValue(LangKey, "ModelRisk_Lang", "Testish")
        ' Clearing the dictionary makes GetLS load the file for the new language.
        Localization.dictionary.Clear()
        Try
            Assert.Equal("Ouvrir", Localization.GetLS("Open"))
            ' A product name inside a translation is replaced by productname, and a key with no
            ' entry is returned as given.
            Assert.Equal("Convertir ModelRisk", Localization.GetLS("Convert"))
            Assert.Equal("No such key", Localization.GetLS("No such key"))
            Localization.productname = "Archer Insight for Excel"
            Assert.Equal("About Archer Insight for Excel", Localization.GetLS("About ModelRisk"))
        Finally
            Localization.productname = "ModelRisk"
            Registry.CurrentUser.OpenSubKey("SOFTWARE\Lantario Software\CustomOptions", True).DeleteValue("ModelRisk_Lang")
            Localization.dictionary.Clear()
            File.Delete(lngFile)
        End Try
    End Sub

End Class
