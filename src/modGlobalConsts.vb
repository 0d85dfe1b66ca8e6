''' <summary>
''' Column name constants are shared by table access and the PACTWARE collection, so one rename
''' changes both.
''' </summary>
Friend Module modGlobalConsts


    'constants [Tables]
    Public Const CTBL_PACTWARE As String = "PACTWARE"

    'Tabellenspalten [PACTWARE] (Werden ausserdem für die PACTWARE-Collection benutzt!!)
    'Tabellenspalten [PWDB_Standard]
    Public Const CCPW_CREATORID As String = "CREATORID"
    Public Const CCPW_CREATORVERSION As String = "CREATORVERSION"
    Public Const CCPW_DATABASEVERSION As String = "DATABASEVERSION"
    Public Const CCPW_CREATIONDATE As String = "CREATIONDATE"
    Public Const CCPW_CHANGEDATE As String = "CHANGEDATE"


    'Tabellenspalten [DATANODE]
    'primary key
    Public Const CTBL_DATANODE As String = "DATANODE"

    Public Const CCDN_NODEID As String = "NODEID"
    Public Const CCDN_PARENTNODEID As String = "PARENTNODEID"

    Public Const CCDN_PWDOID As String = "PWDOID"

    Public Const CCDN_NODETYPE As String = "NODETYPE"
    Public Const CCDN_DATATYPE As String = "DATATYPE"

    'Tabellenspalten [DATANODE_PWDB_Standard]
    Public Const CCDN_CREATIONDATE As String = "CREATIONDATE"
    ''' <summary>
    ''' CREATIONDATE and CHANGEDATE use the same strings as the PACTWARE table columns of the same
    ''' names.
    ''' </summary>
    Public Const CCDN_CHANGEDATE As String = "CHANGEDATE"
    Public Const CCDN_DATA As String = "DATA"

    'Table Column [SORTPOS]
    Public Const CCDN_SORTPOS As String = "SORTPOS"

    ''' <summary>
    ''' The root item name is the same string as the PACTWARE table name.
    ''' </summary>
    Public Const CDB_ROOTITEM As String = "PACTWARE"

    ''' <summary>
    ''' Current project version, one above CPROJECTVERSION_WITHOUT_SORTPOS, so a project at version
    ''' 50 has no SORTPOS column.
    ''' </summary>
    Public Const CPROJECTVERSION As Long = 51

    ' Project version when no SORTPOS column existed.
    Public Const CPROJECTVERSION_WITHOUT_SORTPOS As Long = 50

    ' FB 1564 DB: Pactware 4 for version checking DB
    Public Const CPROJECTVERSION_PW4 As String = "3"

    ' Toplevel node of PWConfig.mdb
    Public Const CSETTINGS As String = "Settings"

    ' Command for creating a default catalogue database (empty project).
    Public Const CCREATECATALOGUE As String = "##CREATECATALOGUE##"

    'SQLite instead of dBase
    Public Const CCLASSID_PWDB As String = "{6F92D6C2-94CF-4fd9-A51C-2C99219CE706}"

    'ClassID of Dummy DB (for self-made environments, etc.)
    Public Const CCLASSID_DEBUG As String = "{9E402FEB-906A-4daa-9B6A-7443E99730A0}"


End Module
