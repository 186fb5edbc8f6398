Option Compare Text
Imports gartara

Public Class filepaths
    ''' <summary>
    ''' Returns the folder remembered for the ledger's statements in the current user's registry, or
    ''' a default Documents subfolder when nothing usable is stored.
    ''' </summary>
    Public Shared Function StatementPath(ByVal ledger As String) As String
        '''''''''Obtain the file path from the registry.
        Dim pp As String = ""
        ' The key is opened writable although it is only read here; a missing key leaves pp empty.
        Dim pkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\Statements_" & ledger, True)
        If Not pkey Is Nothing Then
            ''''''''''''obtain the filename
            pp = pkey.GetValue("filepath", "")
            pkey.Close()
        End If

        ''''''''''''''check the filepath directory first
        If My.Computer.FileSystem.DirectoryExists(pp) = False Then
            If ledger = "SL" Then
                pp = FilePaths.DocumentPath("Customer Statements")
            ElseIf ledger = "PL" Then
                pp = FilePaths.DocumentPath("Supplier Statements")
            End If
        End If
        Return pp
    End Function
    ''' <summary>
    ''' Stores the folder under the per-ledger key that StatementPath reads, creating the parent key
    ''' and ledger subkey when the key does not exist yet. Any registry error is swallowed, so the
    ''' path is simply not remembered.
    ''' </summary>
    Public Shared Sub StatementPathSave(ByVal Ledger As String, ByVal filepath As String)
        'save the filepath where the user saved the file for next time
        Try
            Dim pkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\Statements_" & Ledger, True)
            If Not pkey Is Nothing Then
                ''''''''''''save the filename
                pkey.SetValue("filepath", filepath)
                pkey.Close()
                Exit Sub
            End If
            '''''''if it doesnt exist create it
            Dim pregkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            ' CreateSubKey opens the key if it already exists, so only the missing levels are
            ' created.
            Dim keykey As Microsoft.Win32.RegistryKey = pregkey.CreateSubKey("Beltevex")
            Dim pkey2 As Microsoft.Win32.RegistryKey = keykey.CreateSubKey("Statements_" & Ledger)
            pkey2.SetValue("filepath", filepath)
            pkey2.Close()
            keykey.Close()
            pregkey.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each wrapper below maps a document kind to a fixed folder name under DocumentPath, which
    ''' creates the folder on first use.
    ''' </summary>
    Public Shared Function PurchaseStatus() As String
        Return DocumentPath("Purchase Status")
    End Function
    Public Shared Function PurchaseOrders() As String
        Return DocumentPath("Purchase Orders")
    End Function
    Public Shared Function SalesAcknowledgements() As String
        Return DocumentPath("Sales Acknowledgements")
    End Function
    Public Shared Function PriceLists() As String
        return DocumentPath ("Price Lists")
    End Function
    Public Shared Function SalesOrderStatus() As String
        Return DocumentPath("Sales Order Status")
    End Function
    Public Shared Function EndOfYear() As String
        Return DocumentPath("End Of Year")
    End Function
    Public Shared Function Quotes() As String
        Return DocumentPath("Quotes")
    End Function
    Public Shared Function BankReconciliation() As String
        Return DocumentPath("Reconciliation")
    End Function
    Public Shared Function SalesInvoices() As String
        Return DocumentPath("Sales Invoices")
    End Function
    Public Shared Function Shipping() As String
        Return DocumentPath("Shipping")
    End Function
    Public Shared Function Inventory() As String
        Return DocumentPath("Inventory")
    End Function
    Public Shared Function ExternalWarehouses() As String
        Return DocumentPath("Warehouse Sales")
    End Function
    Public Shared Function CreditNotes() As String
        Return DocumentPath("Credit Notes")
    End Function
    Public Shared Function DebitNotes() As String
        Return DocumentPath("Debit Notes")
    End Function
    ''' <summary>
    ''' Builds &lt;My Documents&gt;\&lt;product name&gt;\&lt;DocName&gt; and creates it when
    ''' missing, along with any missing parent folders; for example, "Quotes" yields a Quotes folder
    ''' inside the product folder in Documents.
    ''' </summary>
    Public Shared Function DocumentPath(ByVal DocName As String) As String
        Dim docpath As String
        Dim mydocpath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        docpath = IO.Path.Combine(mydocpath, My.Application.Info.ProductName, DocName)
        If Not IO.Directory.Exists(docpath) Then
            IO.Directory.CreateDirectory(docpath)
        End If
        Return docpath
    End Function
    ''' <summary>
    ''' Keeps filepath when it names an existing folder. Otherwise it uses &lt;common application
    ''' data&gt;\&lt;company&gt;\&lt;product&gt;\Backups, creating that folder and widening its
    ''' permissions only when it is first created.
    ''' </summary>
    Public Shared Function DatabaseBackup(ByVal filepath As String) As String
        My.User.InitializeWithWindowsUser()
        If My.Computer.FileSystem.DirectoryExists(filepath) = False Then
            filepath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), My.Application.Info.CompanyName, My.Application.Info.ProductName, "Backups")
            If My.Computer.FileSystem.DirectoryExists(filepath) = False Then
                My.Computer.FileSystem.CreateDirectory(filepath)
                setDirectoryACL(filepath)
            End If
        End If
        If filepath.Length = 0 Then
            filepath = DocumentPath("Backups")
        End If
        Return filepath
    End Function
    ''' <summary>
    ''' Returns the shared database folder under common application data, created with the same
    ''' permission change on first use; an existing folder's permissions are left as they are.
    ''' </summary>
    Public Shared Function Database() As String
        Dim path As String
        My.User.InitializeWithWindowsUser()

        path = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), My.Application.Info.CompanyName, My.Application.Info.ProductName, "Database")
        If My.Computer.FileSystem.DirectoryExists(path) = False Then
            My.Computer.FileSystem.CreateDirectory(path)
            setDirectoryACL(path)
        End If
        Return path

    End Function
    Public Shared Sub setDirectoryACL(ByVal dir As String)
        ' S-1-1-0 is the well-known Everyone SID; translating it gives the local account name,
        ' which differs across Windows display languages.
        Dim Everyone_Str As String = New Security.Principal.SecurityIdentifier("S-1-1-0").Translate(GetType(Security.Principal.NTAccount)).ToString()
        Dim DirACL As New Security.AccessControl.DirectorySecurity
        DirACL = IO.Directory.GetAccessControl(dir)
        ' Grants that group full control, inherited by subfolders and files; InheritOnly makes the
        ' rule apply to the children rather than the folder itself.
        DirACL.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(Everyone_Str, Security.AccessControl.FileSystemRights.FullControl, Security.AccessControl.InheritanceFlags.ContainerInherit Or Security.AccessControl.InheritanceFlags.ObjectInherit, Security.AccessControl.PropagationFlags.InheritOnly, Security.AccessControl.AccessControlType.Allow))
        IO.Directory.SetAccessControl(dir, DirACL)
    End Sub
    Public Shared Function LocalUserProgramData() As String
        ' Per-user local application data folder for log files, created on demand; Path.Combine
        ' receives "<product>\log files" as a single part.
        Dim usfp As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), My.Application.Info.ProductName & "\log files")
        If My.Computer.FileSystem.DirectoryExists(usfp) = False Then
            My.Computer.FileSystem.CreateDirectory(usfp)

        End If
        Return usfp
    End Function
    ''' <summary>
    ''' Builds the path inside the application folder's images subfolder without checking that the
    ''' file exists.
    ''' </summary>
    Public Shared Function PostedImageURI() As String
        Dim root As String = My.Application.Info.DirectoryPath
        Return IO.Path.Combine(root, "images", "posted.png")
    End Function
    Public Shared Function NotPostedImageURI() As String
        Dim root As String = My.Application.Info.DirectoryPath
        Return IO.Path.Combine(root, "images", "not_posted.png")
    End Function
End Class
