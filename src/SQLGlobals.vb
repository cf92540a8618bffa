' Provides process-wide settings for the server code (interface language, database type and a few
' counters) and a lookup that turns a server error code into display text. ErrMessage reads
' DefaultLang on every call, so whatever value DefaultLang holds at call time decides the language
' of the text returned. Nothing here enforces an order of calls. Until DefaultLang is assigned it
' holds its enum's default value, and ErrMessage answers in Estonian only if that value is the
' Estonian member. Otherwise it answers in English.
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports Mellaria.SAF.SAFClientServer

Imports Mellaria.SAF.SAFServerBase
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Members of a Visual Basic Module are implicitly shared, so each field below exists once per
''' process and can be used from anywhere in the project without qualification.
''' </summary>
Module SQLGlobals

   ''' <summary>
   ''' Only safLngEstonian is tested in ErrMessage. Every other language value, present or future,
   ''' falls through to the English texts.
   ''' </summary>
   Public DefaultLang As SAFLanguageEnum

   '************************************************
   '  temporary declarations
   '************************************************
   Public Const InExe = False  ' not needed for netsafserver 
   ''' <summary>
   ''' Because it is typed as Object, any member used on it is resolved late, at run time, rather
   ''' than checked when compiling.
   ''' </summary>
   Public FrmDebug As Object
   ''' <summary>
   ''' As a module field it is a single value shared by every caller in the process, not one per
   ''' instance.
   ''' </summary>
   Public InstanceCounter As Integer ' used to generate a uniq temporary record name
   Public Nested As Integer

   ''' <summary>
   ''' As a module field it holds one database type for the whole process.
   ''' </summary>
   Public gDBType As DBTypeEnum 'in TypeLibs

   ''' <summary>
   ''' Uses two nested Select Case blocks: the outer one picks the error code and the inner one
   ''' picks the text for DefaultLang. Every inner block ends in Case Else, and every branch returns
   ''' a string literal, so the result is never Nothing. For example, safSErrUserCanNotDelete
   ''' returns "Kasutajal on kirje kustutamine keelatud" under safLngEstonian and "Insufficient user
   ''' rights to delete" under any other language. To add a message, add an outer Case with its own
   ''' inner language Select; a code without one gets an empty string.
   ''' </summary>
   Public Function ErrMessage(errNr As SAFServerErrorEnum) As String
      '-----------------------------------------------------
      '   Return error message
      '-----------------------------------------------------
      Select Case errNr
         Case SAFServerErrorEnum.safSErrWarning
            ' The language check is repeated inside each error case rather than done once.
            ' Supporting another language therefore means adding a Case to every inner block.
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Hoiatus"
               Case Else
                  Return "Warning"
            End Select
         Case SAFServerErrorEnum.safSErrLinkAssignment
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Lingivälja muutmise viga"
               Case Else
                  Return "Attempting to assign NOTHING to a SAFLink"
            End Select
         Case SAFServerErrorEnum.safSErrUpdateDisallowed
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "(SYS_FLAGS) Kirje muutmine on keelatud"
               Case Else
                  Return "(SYS_FLAGS) Record update is not allowed"
            End Select

         Case SAFServerErrorEnum.safSErrDeleteDisallowed
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "(SYS_FLAGS) Kirje kustutamine on keelatud"
               Case Else
                  Return "(SYS_FLAGS) Record deletion is not allowed"
            End Select
         Case SAFServerErrorEnum.safSErrNotExclusive
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Andmebaas on juba kasutusel"
               Case Else
                  Return "Exclusive open needed"
            End Select
         Case SAFServerErrorEnum.safSErrUserCanNotAdd
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Kasutajal on kirje lisamine keelatud"
               Case Else
                  Return "Insufficient user rights to add"
            End Select
         Case SAFServerErrorEnum.safSErrUserCanNotDelete
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Kasutajal on kirje kustutamine keelatud"
               Case Else
                  Return "Insufficient user rights to delete"
            End Select
         Case SAFServerErrorEnum.safSErrUserCanNotUpdate
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Kasutajal on kirje muutmine keelatud"
               Case Else
                  Return "Insufficient user rights to update"
            End Select
         Case SAFServerErrorEnum.safSErrUserCanNotRead
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Kasutajal ei ole piisavalt õigusi"
               Case Else
                  Return "Insufficient access rights"
            End Select
         Case SAFServerErrorEnum.safSErrFieldWriteOnce
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Ühekordselt muudetav väli"
               Case Else
                  Return "Field is write-once"
            End Select
         Case SAFServerErrorEnum.safSErrFieldReadOnly
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Välja muutmine on keelatud"
               Case Else
                  Return "Field is read-only"
            End Select
         Case SAFServerErrorEnum.safSErrFieldMustBeUnique
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Välja väärtus peab olema unikaalne"
               Case Else
                  Return "Field value must be unique"
            End Select
         ' The texts for this code end in a colon and a space, so anything a caller concatenates
         ' after them reads as the list of blocking dependents.
         Case SAFServerErrorEnum.safSErrDeleteContainsDependents
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Kustutamine ebaõnnestus, leidub sõltuvaid kirjeid: "
               Case Else
                  Return "Cannot delete, dependent records exist: "
            End Select

         '---------- Data Access Layer Errors

         Case SAFServerErrorEnum.safSErrDataAccess
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Andmebaasi viga"
               Case Else
                  Return "Data access error"
            End Select

         Case SAFServerErrorEnum.safSErrUserNotFound
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Kasutajat ei ole kasutajate loetelus"
               Case Else
                  Return "User not found"
            End Select

         Case SAFServerErrorEnum.safSErrEvaluate
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Vigane avaldis"
               Case Else
                  Return "Error evaluating"
            End Select
         Case SAFServerErrorEnum.safSErrUpdateRequired
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Andmebaasi struktuur vajab uuendamist"
               Case Else
                  Return "Database structure out of date!"
            End Select

         Case SAFServerErrorEnum.safSErrFieldNotExists
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Välja ei eksisteeri"
               Case Else
                  Return "Field does not exist"
            End Select

         ' The English text speaks of a workgroup file, while the Estonian text speaks of a
         ' user-rights file. The same code gets both, chosen only by DefaultLang.
         Case SAFServerErrorEnum.safSErrWFNotFound
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Kasutajaõiguste faili ei leidu"
               Case Else
                  Return "Workgroup file not found"
            End Select

         Case SAFServerErrorEnum.safSErrDBNotFound
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Andmebaasi ei leidu"
               Case Else
                  Return "Database not found"
            End Select


            '------------------------------------------------------------
         Case SAFServerErrorEnum.safSErrRestartServer
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Andmebaasiserver vajab uuesti käivitamist"
               Case Else
                  Return "Database server must be restarted"
            End Select
         Case SAFServerErrorEnum.safSErrDatabaseFileLocked
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Andmebaas on lukustatud"
               Case Else
                  Return "Database is locked"
            End Select

         ' Although the code name is generic, both language branches return a message about an
         ' invalid password.
         Case SAFServerErrorEnum.safSErrNotAllowed
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Vigane parool"
               Case Else
                  Return "Invalid user password"
            End Select

         ' The collation name is a fixed literal that appears the same way in both languages.
         ' Changing the required collation means editing both strings.
         Case SAFServerErrorEnum.safSErrUserDefineDBCollation
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Andmebaasi regioon peab olema 'Estonian_CI_AS'"
               Case Else
                  Return "Database collation must be 'Estonian_CI_AS'"
            End Select
         ' This shares its Estonian opening with safSErrNotExclusive but adds that repair is
         ' impossible, so the two codes stay distinct messages.
         Case SAFServerErrorEnum.safSErrAlreadyInUse
            Select Case DefaultLang
               Case SAFLanguageEnum.safLngEstonian
                  Return "Andmebaas on juba kasutusel, korrastus ei ole võimalik"
               Case Else
                  Return "Database already in use, unable to repair"
            End Select
         ' Any code not listed above, including enum members added later, yields an empty string
         ' instead of an exception. A caller that shows the result directly would display blank
         ' text for such codes.
         Case Else
            Return ""
      End Select

   End Function

End Module
