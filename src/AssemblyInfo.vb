Imports System.Reflection

Public Class AssemblyInfo
    Private myType As Type

    Public Sub New()
        MyBase.New()
        myType = GetType(frmMain)
    End Sub


    Public ReadOnly Property AsmName() As String
        Get
            Return myType.Assembly.GetName().Name
        End Get
    End Property

    Public ReadOnly Property AsmFullName() As String
        Get
            Return myType.Assembly.GetName().FullName
        End Get
    End Property

    Public ReadOnly Property CodeBase() As String
        Get
            Return myType.Assembly.CodeBase
        End Get
    End Property

    Public ReadOnly Property Company() As String
        Get
            Dim asmCompany As AssemblyCompanyAttribute = _
             CType(myType.Assembly.GetCustomAttributes( _
             GetType(AssemblyCompanyAttribute), False)(0),  _
             AssemblyCompanyAttribute)

            Return asmCompany.Company
        End Get
    End Property

    Public ReadOnly Property Copyright() As String
        Get
            Dim asmCopyright As AssemblyCopyrightAttribute = _
             CType(myType.Assembly.GetCustomAttributes( _
             GetType(AssemblyCopyrightAttribute), False)(0),  _
             AssemblyCopyrightAttribute)

            Return asmCopyright.Copyright
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Dim asmDescription As AssemblyDescriptionAttribute = _
             CType(myType.Assembly.GetCustomAttributes( _
             GetType(AssemblyDescriptionAttribute), False)(0),  _
             AssemblyDescriptionAttribute)

            Return asmDescription.Description
        End Get
    End Property

    Public ReadOnly Property Product() As String
        Get
            Dim asmProduct As AssemblyProductAttribute = _
             CType(myType.Assembly.GetCustomAttributes( _
             GetType(AssemblyProductAttribute), False)(0),  _
             AssemblyProductAttribute)

            Return asmProduct.Product
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Dim asmTitle As AssemblyTitleAttribute = _
             CType(myType.Assembly.GetCustomAttributes( _
             GetType(AssemblyTitleAttribute), False)(0),  _
             AssemblyTitleAttribute)

            Return asmTitle.Title
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return myType.Assembly.GetName().Version.ToString()
        End Get
    End Property

End Class
