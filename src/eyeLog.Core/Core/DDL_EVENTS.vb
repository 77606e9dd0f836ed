' Numbers 50 DDL operations as single bits 0 through 49 of a flags enum and adds group members
' that Or them together, some groups built from other groups. Groups overlap, so one bit can be
' reached through several groups; DDL_DATABASE_LEVEL_EVENTS covers every bit and so holds every
' other member, which gives EnumTree its single root.
Namespace Core

''' <summary>
''' ULong is needed because the bits run up to 2 ^ 49; Flags lets ToString show an unnamed
''' combination as a comma-separated list of member names.
''' </summary>
<Flags()> _
Public Enum DDL_EVENTS As ULong
  ' EVENT GROUPS
  DDL_DATABASE_LEVEL_EVENTS = DDL_TABLE_VIEW_EVENTS Or _
                              DDL_INDEX_EVENTS Or _
                              DDL_STATISTICS_EVENTS Or _
                              DDL_FUNCTION_EVENTS Or _
                              DDL_PROCEDURE_EVENTS Or _
                              DDL_TRIGGER_EVENTS Or _
                              DDL_SYNONYM_EVENTS Or _
                              DDL_TYPE_EVENTS Or _
                              DDL_SCHEMA_EVENTS Or _
                              DDL_ASSEMBLY_EVENTS Or _
                              DDL_EVENT_NOTIFICATION_EVENTS Or _
                              DDL_DATABASE_SECURITY_EVENTS

  ''' <summary>
  ''' DDL_INDEX_EVENTS and DDL_STATISTICS_EVENTS are also Or'ed directly into
  ''' DDL_DATABASE_LEVEL_EVENTS; repeating bits changes nothing, and EnumTree puts both under this
  ''' 13-bit group, the smaller cover.
  ''' </summary>
  DDL_TABLE_VIEW_EVENTS = DDL_TABLE_EVENTS Or _
                          DDL_VIEW_EVENTS Or _
                          DDL_INDEX_EVENTS Or _
                          DDL_STATISTICS_EVENTS

  DDL_TABLE_EVENTS = CREATE_TABLE Or _
                     ALTER_TABLE Or _
                     DROP_TABLE

  DDL_VIEW_EVENTS = CREATE_VIEW Or _
                    ALTER_VIEW Or _
                    DROP_VIEW

  DDL_INDEX_EVENTS = CREATE_INDEX Or _
                     ALTER_INDEX Or _
                     DROP_INDEX Or _
                     CREATE_XML_INDEX

  DDL_STATISTICS_EVENTS = CREATE_STATISTICS Or _
                          UPDATE_STATISTICS Or _
                          DROP_STATISTICS

  DDL_SYNONYM_EVENTS = CREATE_SYNONYM Or _
                       DROP_SYNONYM

  DDL_FUNCTION_EVENTS = CREATE_FUNCTION Or _
                        ALTER_FUNCTION Or _
                        DROP_FUNCTION

  DDL_PROCEDURE_EVENTS = CREATE_PROCEDURE Or _
                         ALTER_PROCEDURE Or _
                         DROP_PROCEDURE

  DDL_TRIGGER_EVENTS = CREATE_TRIGGER Or _
                       ALTER_TRIGGER Or _
                       DROP_TRIGGER

  DDL_EVENT_NOTIFICATION_EVENTS = CREATE_EVENT_NOTIFICATION Or _
                                  DROP_EVENT_NOTIFICATION

  DDL_ASSEMBLY_EVENTS = CREATE_ASSEMBLY Or _
                        ALTER_ASSEMBLY Or _
                        DROP_ASSEMBLY

  DDL_TYPE_EVENTS = CREATE_TYPE Or _
                    DROP_TYPE

  ''' <summary>
  ''' DDL_SCHEMA_EVENTS also appears directly in DDL_DATABASE_LEVEL_EVENTS; with 19 bits this group
  ''' is the smaller cover, so EnumTree places it here.
  ''' </summary>
  DDL_DATABASE_SECURITY_EVENTS = DDL_CERTIFICATE_EVENTS Or _
                                 DDL_USER_EVENTS Or _
                                 DDL_ROLE_EVENTS Or _
                                 DDL_APPLICATION_ROLE_EVENTS Or _
                                 DDL_SCHEMA_EVENTS Or _
                                 DDL_AUTHORIZATION_DATABASE_EVENTS Or _
                                 DDL_GDR_DATABASE_EVENTS  ' Grant, Revoke, Deny

  DDL_CERTIFICATE_EVENTS = CREATE_CERTIFICATE Or _
                           ALTER_CERTIFICATE Or _
                           DROP_CERTIFICATE

  DDL_USER_EVENTS = CREATE_USER Or _
                    ALTER_USER Or _
                    DROP_USER

  DDL_ROLE_EVENTS = CREATE_ROLE Or _
                    ALTER_ROLE Or _
                    DROP_ROLE

  DDL_APPLICATION_ROLE_EVENTS = CREATE_APPROLE Or _
                                ALTER_APPROLE Or _
                                DROP_APPROLE

  DDL_SCHEMA_EVENTS = CREATE_SCHEMA Or _
                      ALTER_SCHEMA Or _
                      DROP_SCHEMA

  DDL_GDR_DATABASE_EVENTS = GRANT_DATABASE Or _
                            DENY_DATABASE Or _
                            REVOKE_DATABASE

  ''' <summary>
  ''' A single bit rather than an Or of members, so it is both a group and its only operation, and a
  ''' leaf in EnumTree.
  ''' </summary>
  DDL_AUTHORIZATION_DATABASE_EVENTS = (2 ^ 49)


  ''' <summary>
  ''' ^ yields a Double that is converted to the ULong member; powers of two up to 2 ^ 49 are exact,
  ''' so each member below sets exactly one bit and no two share one.
  ''' </summary>
  CREATE_TABLE = (2 ^ 0)
  ALTER_TABLE = (2 ^ 1)
  DROP_TABLE = (2 ^ 2)

  CREATE_VIEW = (2 ^ 3)
  ALTER_VIEW = (2 ^ 4)
  DROP_VIEW = (2 ^ 5)

  CREATE_INDEX = (2 ^ 6)
  ALTER_INDEX = (2 ^ 7)
  DROP_INDEX = (2 ^ 8)
  CREATE_XML_INDEX = (2 ^ 9)

  CREATE_STATISTICS = (2 ^ 10)
  UPDATE_STATISTICS = (2 ^ 11)
  DROP_STATISTICS = (2 ^ 12)

  CREATE_SYNONYM = (2 ^ 13)
  DROP_SYNONYM = (2 ^ 14)

  CREATE_FUNCTION = (2 ^ 15)
  ALTER_FUNCTION = (2 ^ 16)
  DROP_FUNCTION = (2 ^ 17)

  CREATE_PROCEDURE = (2 ^ 18)
  ALTER_PROCEDURE = (2 ^ 19)
  DROP_PROCEDURE = (2 ^ 20)

  CREATE_TRIGGER = (2 ^ 21)
  ALTER_TRIGGER = (2 ^ 22)
  DROP_TRIGGER = (2 ^ 23)

  CREATE_EVENT_NOTIFICATION = (2 ^ 24)
  DROP_EVENT_NOTIFICATION = (2 ^ 25)

  CREATE_ASSEMBLY = (2 ^ 26)
  ALTER_ASSEMBLY = (2 ^ 27)
  DROP_ASSEMBLY = (2 ^ 28)

  CREATE_TYPE = (2 ^ 29)
  DROP_TYPE = (2 ^ 30)

  ''' <summary>
  ''' 2 ^ 31 is one past Integer.MaxValue, and from 2 ^ 32 on the values exceed UInteger too, so
  ''' only a 64-bit base holds the members from here on.
  ''' </summary>
  CREATE_CERTIFICATE = (2 ^ 31)
  ALTER_CERTIFICATE = (2 ^ 32)
  DROP_CERTIFICATE = (2 ^ 33)

  CREATE_USER = (2 ^ 34)
  ALTER_USER = (2 ^ 35)
  DROP_USER = (2 ^ 36)

  CREATE_ROLE = (2 ^ 37)
  ALTER_ROLE = (2 ^ 38)
  DROP_ROLE = (2 ^ 39)

  CREATE_APPROLE = (2 ^ 40)
  ALTER_APPROLE = (2 ^ 41)
  DROP_APPROLE = (2 ^ 42)

  CREATE_SCHEMA = (2 ^ 43)
  ALTER_SCHEMA = (2 ^ 44)
  DROP_SCHEMA = (2 ^ 45)

  GRANT_DATABASE = (2 ^ 46)
  DENY_DATABASE = (2 ^ 47)
  REVOKE_DATABASE = (2 ^ 48)

End Enum

End Namespace
