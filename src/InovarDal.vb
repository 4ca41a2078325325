Imports InovarMais.Core
Imports InovarMais.Core.Shared

Namespace Global.InovarDal.DataStructRegular

    ''' <summary>
    ''' A class's characterization settings: the questionnaire it uses, Nothing for the default.
    ''' </summary>
    Public Class ConfigTurmaCaracterizacao
        Public Property Questionario As String
    End Class

End Namespace

Namespace Global.InovarDal.DALENSINOBASICO

    ''' <summary>
    ''' A regular school class, loaded by id: its school year and grade level.
    ''' </summary>
    Public Class Turma
        Inherits RecordBase

        ''' <summary>
        ''' The vocational Turma's constructor calls this one implicitly, so it must stay even
        ''' though it loads nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(id As Integer)
            LoadByKey(id)
        End Sub

        Public Property PK_Turma As Integer
        Public Property AnoLectivo As Integer
        Public Property Fk_Ano As Integer

        ''' <summary>
        ''' The search path is "inovar,dbo", so M_Turma is looked up in schema inovar first.
        ''' </summary>
        Protected Overrides ReadOnly Property ConnectionString As String = SQL.GetConnectionString(BdItem.Inovar)
        ''' <summary>
        ''' Aliasing FK_Nivel as Fk_Ano gives the column the name of the property it fills.
        ''' </summary>
        Protected Overrides ReadOnly Property SelectSql As String = "select PK_Turma, AnoLectivo, FK_Nivel as Fk_Ano from M_Turma"
        Protected Overrides ReadOnly Property KeyColumn As String = "PK_Turma"
    End Class

End Namespace

Namespace Global.InovarProfissionalDAL.DAL

    ''' <summary>
    ''' A vocational school class, loaded by id: its school year and grade level.
    ''' </summary>
    Public Class Turma
        Inherits InovarDal.DALENSINOBASICO.Turma

        ''' <summary>
        ''' This calls LoadByKey itself rather than MyBase.New(id). A derived auto-property's
        ''' initial value is set only after the base constructor returns, so loading from the base
        ''' constructor would find no connection string here.
        ''' </summary>
        Public Sub New(id As Integer)
            LoadByKey(id)
        End Sub

        ''' <summary>
        ''' Only the connection changes. The same query and key read M_Turma with the search path
        ''' "inovarprofissional,dbo".
        ''' </summary>
        Protected Overrides ReadOnly Property ConnectionString As String = SQL.GetConnectionString(BdItem.InovarProfissional)
    End Class

End Namespace

Namespace Global.InovarDal.DALIDENT

    Public Class NomeAnoEscolar
        Inherits RecordBase

        Public Class Columns
            Public Const Pk_NomeAnoEscolar As String = "Pk_NomeAnoEscolar"
        End Class

        Public Property Pk_NomeAnoEscolar As Integer
        Public Property Nome As String

        ''' <summary>
        ''' Ident maps to schema dbo, so the search path here is "dbo,dbo".
        ''' </summary>
        Protected Overrides ReadOnly Property ConnectionString As String = SQL.GetConnectionString(BdItem.Ident)
        Protected Overrides ReadOnly Property SelectSql As String = "select Pk_NomeAnoEscolar, Nome from NomeAnoEscolar"
        ''' <summary>
        ''' Taking the key from Columns keeps the query's key name identical to the constant that
        ''' callers filter on.
        ''' </summary>
        Protected Overrides ReadOnly Property KeyColumn As String = Columns.Pk_NomeAnoEscolar
    End Class

    Public Class NomeAnoEscolarCollection
        Inherits RecordCollection(Of NomeAnoEscolar)
    End Class

End Namespace

Namespace Global.InovarDal.DALMISI

    ''' <summary>
    ''' The MISI lookups share one shape: a key and its label, Designacao.
    ''' </summary>
    Public MustInherit Class LookupMisi
        Inherits RecordBase

        Public Property Designacao As String

        ''' <summary>
        ''' Every lookup reads from Ident, that is, schema dbo.
        ''' </summary>
        Protected Overrides ReadOnly Property ConnectionString As String = SQL.GetConnectionString(BdItem.Ident)
        ''' <summary>
        ''' This is a getter rather than an initialized value, so it reads the subclass's KeyColumn
        ''' only when asked, after that subclass has been initialized.
        ''' </summary>
        Protected Overrides ReadOnly Property SelectSql As String
            Get
                ' The table is the runtime class name: Nacionalidade_Misi gives "select
                ' Pk_NacionalidadeMISI, Designacao from Nacionalidade_Misi". Renaming a subclass
                ' therefore changes the table it reads.
                Return "select " & KeyColumn & ", Designacao from " & Me.GetType().Name
            End Get
        End Property
    End Class

    Public Class Nacionalidade_Misi
        Inherits LookupMisi

        Public Class Columns
            ''' <summary>
            ''' The chart methods filter on this constant with SubSonic.Comparison.In, passing the
            ''' distinct codes found among the students.
            ''' </summary>
            Public Const Pk_NacionalidadeMISI As String = "Pk_NacionalidadeMISI"
        End Class

        ''' <summary>
        ''' The charts build their code-to-label dictionary from this property and Designacao, and
        ''' look labels up by the students' ids.
        ''' </summary>
        Public Property Pk_NacionalidadeMISI As Integer
        Protected Overrides ReadOnly Property KeyColumn As String = Columns.Pk_NacionalidadeMISI
    End Class

    ''' <summary>
    ''' The chart code creates one of these, narrows it with Where and calls Load before turning it
    ''' into a dictionary.
    ''' </summary>
    Public Class Nacionalidade_MisiCollection
        Inherits RecordCollection(Of Nacionalidade_Misi)
    End Class

    Public Class FormacaoAcademica_Misi
        Inherits LookupMisi

        Public Class Columns
            Public Const Pk_FormacaoAcademicaMISI As String = "Pk_FormacaoAcademicaMISI"
        End Class

        Public Property Pk_FormacaoAcademicaMISI As Integer
        Protected Overrides ReadOnly Property KeyColumn As String = Columns.Pk_FormacaoAcademicaMISI
    End Class

    Public Class FormacaoAcademica_MisiCollection
        Inherits RecordCollection(Of FormacaoAcademica_Misi)
    End Class

    Public Class SituacaoEmprego_Misi
        Inherits LookupMisi

        Public Class Columns
            Public Const Pk_SituacaoEmpregoMISI As String = "Pk_SituacaoEmpregoMISI"
        End Class

        Public Property Pk_SituacaoEmpregoMISI As Integer
        Protected Overrides ReadOnly Property KeyColumn As String = Columns.Pk_SituacaoEmpregoMISI
    End Class

    Public Class SituacaoEmprego_MisiCollection
        Inherits RecordCollection(Of SituacaoEmprego_Misi)
    End Class

    Public Class Parentesco_Misi
        Inherits LookupMisi

        Public Class Columns
            ''' <summary>
            ''' This lookup's key column is plain Id, unlike the Pk_...MISI names of the other
            ''' lookups. EE_Parentesco filters and keys on it.
            ''' </summary>
            Public Const Id As String = "Id"
        End Class

        Public Property Id As Integer
        Protected Overrides ReadOnly Property KeyColumn As String = Columns.Id
    End Class

    Public Class Parentesco_MisiCollection
        Inherits RecordCollection(Of Parentesco_Misi)
    End Class

End Namespace

Namespace Global.InovarDal._Cache

    Public Enum SO_RESULTADOS
        Final_Pos_Recurso
    End Enum

End Namespace
