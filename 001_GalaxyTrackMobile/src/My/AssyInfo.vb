Option Strict On
Option Explicit On

Imports System.IO
Imports System.Reflection

Namespace My

    ''' <summary>
    ''' This class exposes information about the application or assembly. (Similar to the
    ''' information provided by the help-about box). This is accomplished by exposing information
    ''' from the assembly attributes.
    ''' </summary>
    Public Class AssyInfo

#Region "Member Variables"

        ''' <summary>
        ''' The assembly is fixed at construction; the cached strings below are filled in lazily.
        ''' </summary>
        Protected mAssembly As Assembly
        Protected mAssemblyName As String
        Protected mCompanyName As String
        Protected mCopyright As String
        Protected mDescription As String
        Protected mDirectoryPath As String
        Protected mProductName As String
        Protected mTitle As String
        Protected mTrademark As String
        Protected mVersion As Version

#End Region

#Region "Constructor"

        Public Sub New()
            ' Describes the assembly whose code called this constructor, which is not necessarily
            ' the entry assembly.
            mAssembly = Assembly.GetCallingAssembly()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' This is a separate AppBase instance from AppBase.Default, and creating it also builds
        ''' another AssyInfo.
        ''' </summary>
        Private Shared Provider As AppBase = New AppBase

        Public Shared ReadOnly Property [Default]() As AppBase
            Get
                Return Provider
            End Get
        End Property
        '''<summary>
        ''' Assembly Name (thus, primary module name)
        ''' Same as App.EXEName in VB6.
        '''</summary>
        Public ReadOnly Property AssemblyName() As String
            Get
                ' Not cached, so the assembly name is read again on every call.
                Return mAssembly.GetName().Name
            End Get
        End Property

        '''<summary>
        ''' The company name provided in the assembly attributes.
        '''</summary>
        Public ReadOnly Property CompanyName() As String
            Get
                ' The value is cached after the first read. A missing attribute is cached as "",
                ' so the attribute lookup runs only once. The properties below follow the same
                ' rule.
                If (mCompanyName Is Nothing) Then
                    Dim attr As AssemblyCompanyAttribute = CType(GetAttribute(GetType(AssemblyCompanyAttribute)), AssemblyCompanyAttribute)
                    If attr Is Nothing Then
                        mCompanyName = ""
                    Else
                        mCompanyName = attr.Company
                    End If
                End If

                Return mCompanyName
            End Get
        End Property

        '''<summary>
        ''' The copyright notice provided in the assembly attributes.
        '''</summary>
        Public ReadOnly Property Copyright() As String
            Get
                If (mCopyright Is Nothing) Then
                    Dim attr As AssemblyCopyrightAttribute = CType(GetAttribute(GetType(AssemblyCopyrightAttribute)), AssemblyCopyrightAttribute)
                    If attr Is Nothing Then
                        mCopyright = ""
                    Else
                        mCopyright = attr.Copyright
                    End If
                End If

                Return mCopyright
            End Get
        End Property

        '''<summary>
        ''' The description provided in the assembly attributes.
        '''</summary>
        Public ReadOnly Property Description() As String
            Get
                If (mDescription Is Nothing) Then
                    Dim attr As AssemblyDescriptionAttribute = CType(GetAttribute(GetType(AssemblyDescriptionAttribute)), AssemblyDescriptionAttribute)
                    If attr Is Nothing Then
                        mDescription = ""
                    Else
                        mDescription = attr.Description
                    End If
                End If

                Return mDescription
            End Get
        End Property


        '''<summary>
        ''' The associated trademark data.
        ''' </summary>
        Public ReadOnly Property Trademark() As String
            Get
                If (mTrademark Is Nothing) Then
                    Dim attr As AssemblyTrademarkAttribute = CType(GetAttribute(GetType(AssemblyTrademarkAttribute)), AssemblyTrademarkAttribute)
                    If attr Is Nothing Then
                        mTrademark = ""
                    Else
                        mTrademark = attr.Trademark
                    End If
                End If

                Return mTrademark
            End Get
        End Property


        '''<summary>
        ''' The directory that contains the assembly's main module.
        '''</summary>
        Public ReadOnly Property DirectoryPath() As String
            Get
                ' Uses the first module, which is the one holding the manifest, and returns its
                ' folder without a trailing separator.
                Return IO.Path.GetDirectoryName(mAssembly.GetModules()(0).FullyQualifiedName)
            End Get
        End Property

        '''<summary>
        ''' The product name provided in the assembly attributes. This may or may not equal the current Assembly Name.
        '''</summary>
        Public ReadOnly Property ProductName() As String
            Get
                If (mProductName Is Nothing) Then
                    Dim attr As AssemblyProductAttribute = CType(GetAttribute(GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
                    If attr Is Nothing Then
                        mProductName = ""
                    Else
                        mProductName = attr.Product
                    End If
                End If

                Return mProductName
            End Get
        End Property

        '''<summary>
        ''' The title provided in the assembly attributes.
        '''</summary>
        Public ReadOnly Property Title() As String
            Get
                If (mTitle Is Nothing) Then
                    Dim attr As AssemblyTitleAttribute = CType(GetAttribute(GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
                    If attr Is Nothing Then
                        mTitle = ""
                    Else
                        mTitle = attr.Title
                    End If
                End If

                Return mTitle
            End Get
        End Property

        '''<summary>
        ''' The version number of the assembly.
        '''</summary>
        Public ReadOnly Property Version() As Version
            Get
                ' Taken from the assembly name, not from a file-version attribute. Not cached.
                Return mAssembly.GetName().Version
            End Get
        End Property

#End Region

#Region "Protected Methods"

        '''<summary>
        ''' This method retrieves a specific attribute from the calling assembly.  
        ''' ONLY works for single-specified attributes
        '''</summary>
        Protected Function GetAttribute(ByVal AttributeType As Type) As Object
            ' Returns Nothing when there is no assembly or no matching attribute. When several
            ' match, only the first is returned.
            If Not (mAssembly Is Nothing) Then
                ' False means attributes declared on base types are not included.
                Dim attributes() As Object = mAssembly.GetCustomAttributes(AttributeType, False)
                If attributes.Length > 0 Then
                    Return attributes(0)
                End If
            End If

            Return Nothing
        End Function

#End Region

    End Class

End Namespace
