' Stand-in for InovarProfissionalDAL.DAL, the generated SubSonic DAL of the professional database:
' the tables the students export joins (their columns as TableColumns) and the guardian record.
Imports InovarMais.Core.[Shared]
Imports SubSonic

Namespace InovarProfissionalDAL.DAL

    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.Select
            Return New SubSonic.Select(columns)
        End Function
    End Class

    Public Class Matricula
        Public Shared ReadOnly Schema As New TableSchema.Table("M_Matricula", BdItem.Profissional)
        Public Shared ReadOnly Pk_MatriculaColumn As New TableSchema.TableColumn(Schema, Columns.Pk_Matricula)
        Public Class Columns
            Public Const Pk_Matricula As String = "PK_Matricula"
        End Class
    End Class

    Public Class LinhaMatricula
        Public Shared ReadOnly Schema As New TableSchema.Table("M_LinhaMatricula", BdItem.Profissional)
        Public Shared ReadOnly Pk_LinhaMatriculaColumn As New TableSchema.TableColumn(Schema, "PK_LinhaMatricula")
        Public Shared ReadOnly Fk_MatriculaColumn As New TableSchema.TableColumn(Schema, "FK_Matricula")
        Public Shared ReadOnly Fk_OfertaTurnoColumn As New TableSchema.TableColumn(Schema, "FK_OfertaTurno")
        Public Shared ReadOnly ClassificacaoFinalColumn As New TableSchema.TableColumn(Schema, "ClassificacaoFinal")
    End Class

    Public Class OfertaTurno
        Public Shared ReadOnly Schema As New TableSchema.Table("M_OfertaTurno", BdItem.Profissional)
        Public Shared ReadOnly Pk_OfertaTurnoColumn As New TableSchema.TableColumn(Schema, "PK_OfertaTurno")
        Public Shared ReadOnly Fk_OfertaCurricularColumn As New TableSchema.TableColumn(Schema, "FK_OfertaCurricular")
    End Class

    Public Class OfertaCurricular
        Public Shared ReadOnly Schema As New TableSchema.Table("M_OfertaCurricular", BdItem.Profissional)
        Public Shared ReadOnly Pk_OfertaCurricularColumn As New TableSchema.TableColumn(Schema, "PK_OfertaCurricular")
        Public Shared ReadOnly Fk_TurmaColumn As New TableSchema.TableColumn(Schema, "FK_Turma")
        Public Shared ReadOnly Fk_DistribuicaoCurricularColumn As New TableSchema.TableColumn(Schema, "FK_DistribuicaoCurricular")
    End Class

    Public Class DistribuicaoCurricular
        Public Shared ReadOnly Schema As New TableSchema.Table("C_DistribuicaoCurricular", BdItem.Profissional)
        Public Shared ReadOnly Pk_DistribuicaoCurricularColumn As New TableSchema.TableColumn(Schema, "PK_DistribuicaoCurricular")
        Public Shared ReadOnly Fk_MatrizCurricularColumn As New TableSchema.TableColumn(Schema, "FK_MatrizCurricular")
    End Class

    Public Class MatrizCurricular
        Public Shared ReadOnly Schema As New TableSchema.Table("C_MatrizCurricular", BdItem.Profissional)
        Public Shared ReadOnly Pk_MatrizCurricularColumn As New TableSchema.TableColumn(Schema, "PK_MatrizCurricular")
        Public Shared ReadOnly Fk_DisciplinaColumn As New TableSchema.TableColumn(Schema, "FK_Disciplina")
        Public Shared ReadOnly OrdemColumn As New TableSchema.TableColumn(Schema, "Ordem")
        Public Shared ReadOnly Fk_GrupoOpcaoDisciplinarColumn As New TableSchema.TableColumn(Schema, "FK_GrupoOpcaoDisciplinar")
    End Class

    ''' <summary>A student's grade in one module of a subject.</summary>
    Public Class LinhaMatriculaModulo
        Public Shared ReadOnly Schema As New TableSchema.Table("M_LinhaMatriculaModulo", BdItem.Profissional)
        Public Shared ReadOnly Fk_LinhaMatriculaColumn As New TableSchema.TableColumn(Schema, "FK_LinhaMatricula")
        Public Shared ReadOnly Fk_DistribuicaoModuloColumn As New TableSchema.TableColumn(Schema, "FK_DistribuicaoModulo")
        Public Shared ReadOnly Fk_SituacaoModuloColumn As New TableSchema.TableColumn(Schema, "FK_SituacaoModulo")
        Public Shared ReadOnly NotaColumn As New TableSchema.TableColumn(Schema, "Nota")
        Public Shared ReadOnly DataNotaColumn As New TableSchema.TableColumn(Schema, "DataNota")
    End Class

    Public Class DistribuicaoModulo
        Public Shared ReadOnly Schema As New TableSchema.Table("M_DistribuicaoModulo", BdItem.Profissional)
        Public Shared ReadOnly Pk_DistribuicaoModuloColumn As New TableSchema.TableColumn(Schema, "PK_DistribuicaoModulo")
        Public Shared ReadOnly Fk_ModuloCurricularColumn As New TableSchema.TableColumn(Schema, "FK_ModuloCurricular")
        Public Shared ReadOnly CargaHorariaColumn As New TableSchema.TableColumn(Schema, "CargaHoraria")
    End Class

    Public Class ModuloCurricular
        Public Shared ReadOnly Schema As New TableSchema.Table("C_ModuloCurricular", BdItem.Profissional)
        Public Shared ReadOnly Pk_ModuloCurricularColumn As New TableSchema.TableColumn(Schema, "PK_ModuloCurricular")
        Public Shared ReadOnly CodigoColumn As New TableSchema.TableColumn(Schema, "Codigo")
        Public Shared ReadOnly DesignacaoColumn As New TableSchema.TableColumn(Schema, "Designacao")
    End Class

    ''' <summary>A guardian of a professional student (its document type is TipoDocumentoIdentificacao).</summary>
    Public Class EncarregadoEducacao
        Public Shared ReadOnly Schema As New TableSchema.Table("D_EncarregadoEducacao", BdItem.Profissional)
        Public Class Columns
            Public Const Pk_EncarregadoEducacao As String = "PK_EncarregadoEducacao"
        End Class

        Public Property Pk_EncarregadoEducacao As Integer
        Public Property Nome As String
        Public Property Sexo As String
        Public Property DataNascimento As Date
        Public Property Residencia As String
        Public Property Fk_CodigoPostal As Integer
        Public Property Fk_Naturalidade As Integer
        Public Property Fk_Nacionalidade As Integer
        Public Property Telemovel As String
        Public Property Telefone As String
        Public Property Email As String
        Public Property TipoDocumentoIdentificacao As Integer
        Public Property DocIdent As String
        Public Property Nif As Integer?
        Public Property Niss As String
        Public Property Sns As String
        Public Property Tipo As Integer
        Public Property CodigoEnquadramento As String
        Public Property PlataformaConsentimento As String

        Public ReadOnly Property NifHasValue As Boolean
            Get
                Return Nif.HasValue
            End Get
        End Property
    End Class

End Namespace
