' Replacement for the maker's helper library FenleTra.Common: reads one key of an INI file
' (UTF-8) through the package ini-parser-netstandard.
Namespace FenleTra.Common.SkFile

    Public Class SkFile

        Public Function IniFile_Get(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String, ByVal strPath As String) As String
            Dim data As IniParser.Model.IniData = New IniParser.FileIniDataParser().ReadFile(strPath, System.Text.Encoding.UTF8)
            If data.Sections.ContainsSection(strSection) AndAlso data(strSection).ContainsKey(strKey) Then
                Return data(strSection)(strKey)
            End If
            Return strDefault
        End Function

    End Class

End Namespace
