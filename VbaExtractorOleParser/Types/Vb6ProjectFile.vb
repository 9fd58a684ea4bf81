Imports System.Collections.Specialized
Imports System.Text

Namespace Global.VbaExtractor.Types
    ''' <summary>
    ''' The VB6 project file that lists the attributes, references and source files of the project.
    ''' </summary>
    Public Class Vb6ProjectFile
        Inherits Vb6File

        ''' <remarks>Written in the order they were added.</remarks>
        Public ReadOnly Attributes As New OrderedDictionary
        Public ReadOnly References As New List(Of ActiveXReference)
        Public ReadOnly SourceFiles As New List(Of SourceFile)

        Public Overrides ReadOnly Property FileExtension As String
            Get
                Return ".vbp"
            End Get
        End Property

        ''' <summary>
        ''' Lines are built in a fixed order (attributes, references, source files, then Name last),
        ''' each ending in CRLF, so the same project always gives the same text.
        ''' </summary>
        Public Overrides ReadOnly Property Code As String
            Get
                Dim text As New StringBuilder

                For Each attribute As DictionaryEntry In Attributes
                    text.Append(attribute.Key & "=" & attribute.Value & vbCrLf)
                Next

                For Each reference In References
                    With reference
                        ' The braces in the output come from Guid itself. For example, Guid
                        ' "{00020430-0000-0000-C000-000000000046}", versions "2" and "0", Lcid
                        ' "0", a hint path and Name "OLE Automation" give
                        ' "Reference=*\G{00020430-0000-0000-C000-000000000046}#2.0#0#<hint
                        ' path>#OLE Automation".
                        text.Append(String.Format("Reference=*\G{0}#{1}.{2}#{3}#{4}#{5}{6}", _
                                                  .Guid, .MajorVersion, .MinorVersion, .Lcid, .HintPath, .Name, vbCrLf))
                    End With
                Next

                For Each source In SourceFiles
                    ' Any source that is not a Vb6Class is listed as a module, for example
                    ' "Module=Module1; Module1.bas".
                    text.Append(String.Format("{0}={1}; {2}{3}{4}", _
                                              If(TypeOf source Is Vb6Class, "Class", "Module"), _
                                              source.Name, source.FileName, source.FileExtension, vbCrLf))
                Next

                ' The project name is written in double quotes, for example Name="VBAProject".
                text.Append("Name=""" & Name & """" & vbCrLf)
                Return text.ToString
            End Get
        End Property
    End Class
End Namespace
