' Stand-in for the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine): the real runtime is a
' Windows-only renderer that can't be had here. It keeps what the page sets on a report so that the
' viewer stand-in can show it; it renders no report design.
Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Public ReadOnly Property FileName As String = ""
        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property Database As New Database()
        Public ReadOnly Property DataDefinition As New DataDefinition()
        Public ReadOnly Property DataSource As DataTable

        Public Sub Load(ByVal filename As String)
            If Not IO.File.Exists(filename) Then
                Throw New IO.FileNotFoundException("Load report failed: " & IO.Path.GetFileName(filename), filename)
            End If
            _FileName = filename
            ' The design's own selection formula and formula fields replace what was set before; a blank design has none.
            RecordSelectionFormula = ""
            DataDefinition.FormulaFields.Clear()
        End Sub

        ' Lets go of the loaded report.
        Public Sub Close()
            _FileName = ""
            _DataSource = Nothing
        End Sub

        Public Sub SetDataSource(ByVal table As DataTable)
            _DataSource = table
        End Sub

        Public ReadOnly Property HasRecords As Boolean
            Get
                Return DataSource IsNot Nothing AndAlso DataSource.Rows.Count > 0
            End Get
        End Property
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables()
    End Class

    Public Class Tables
        Inherits List(Of Table)
    End Class

    Public Class Table
        Public ReadOnly Property LogOnInfo As New CrystalDecisions.Shared.TableLogOnInfo()

        Public Sub ApplyLogOnInfo(ByVal logOnInfo As CrystalDecisions.Shared.TableLogOnInfo)
            _LogOnInfo = logOnInfo
        End Sub
    End Class

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New FormulaFieldDefinitions()
    End Class

    ' A blank report design declares no fields: a field is made the first time the page names it.
    Public Class FormulaFieldDefinitions
        Inherits List(Of FormulaFieldDefinition)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As FormulaFieldDefinition
            Get
                Dim field As FormulaFieldDefinition = Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
                If field Is Nothing Then
                    field = New FormulaFieldDefinition(name)
                    Add(field)
                End If
                Return field
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As FormulaFieldDefinition
            Get
                While Count <= index
                    Add(New FormulaFieldDefinition(Count.ToString()))
                End While
                Return MyBase.Item(index)
            End Get
        End Property
    End Class

    Public Class FormulaFieldDefinition
        Public ReadOnly Property Name As String
        Public Property Text As String = ""

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class
End Namespace
