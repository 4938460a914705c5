/*
 * Holds the program's numeric error codes as int constants grouped in nested structs, and turns a
 * code into a resource message, a constant name, or a yes/no on whether it counts as an unknown
 * failure. GetMessage builds a resource key from the number alone. GetEnumNameByCode scans the
 * public constants by reflection on its first call and caches a code-to-name dictionary in a
 * static field. Both IsUnknownError methods call that lookup and test the returned name for the
 * text "Unknown", so renaming or adding a constant can change how a code is classified, not just
 * the name reported for it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Dornetor.Enums
{
    /// <summary>
    /// Central catalogue of numeric error codes. Each nested struct groups one area and uses its
    /// own numeric range, e.g. Formula 700-795, DataHook 15000-15020. GetEnumNameByCode reads these
    /// constants by reflection, so the struct layout and the int type of every constant are relied
    /// on.
    /// </summary>
    public struct ErrorCodes
    {
        /// <summary>
        /// Returns the localized message for a code, or the generic message when the code has no
        /// resource entry.
        /// </summary>
        public static string GetMessage(int exitCode)
        {
            // Resource keys are "ErrorCode" plus the code padded to at least four digits. For
            // example, 7 gives "ErrorCode0007", 3601 gives "ErrorCode3601" and 15000 gives
            // "ErrorCode15000". A new code therefore needs a resource entry under exactly this
            // key, or callers get the fallback text.
            string message = Dornetor.Resources.ErrorCodes.ResourceManager.GetString(String.Format("ErrorCode{0:0000}", exitCode));
            // ResourceManager.GetString returns null when the key has no entry in the current UI
            // culture or its fallbacks, which is the case tested here. A negative code formats as,
            // for example, "ErrorCode-0005", which takes the fallback branch unless the resources
            // hold that exact key.
            if (message != null)
            {
                // Any non-null entry is returned unchanged, including an empty string.
                return message;
            }
            else
            {
                // Falls back to the message for UnknownError (1), so a missing resource entry
                // looks to the caller like an unknown error rather than a null.
                return Dornetor.Resources.ErrorCodes.ResourceManager.GetString("ErrorCode0001");
            }
        }

        /// <summary>
        /// Reverse map from code to constant name. It is built once, on the first call, and kept
        /// for the process lifetime.
        /// </summary>
        private static Dictionary<int, string> _EnumNamesByCode;
        /// <summary>
        /// Returns the constant name for a code, such as "AccessTokenExpired" for 3602. Returns
        /// null when no constant has that value. Only the bare field name is returned, so the same
        /// name in two structs (for example QuotaReached) cannot be told apart by the result.
        /// </summary>
        public static string GetEnumNameByCode(int errorCode)
        {
            // There is no lock around this null test. Two threads making the first call together
            // may each build their own map, and one of them ends up stored. Every later call skips
            // straight to the lookup at the end.
            if (_EnumNamesByCode == null)
            {
                // The map is filled while only this call sees it, and published when complete.
                var enumNamesByCode = new Dictionary<int, string>();

                // Reflection starts from the outer struct itself. GetValue(null) below works
                // without an instance because const fields are static.
                var mainType = typeof(Dornetor.Enums.ErrorCodes);

                // Top-level constants are added with no exception handling. A second top-level
                // constant sharing a value would therefore throw here, and no map would be kept.
                foreach (var field in mainType.GetFields())
                {
                    // The cast assumes every public field is an int constant. A field of another
                    // type would throw an InvalidCastException.
                    enumNamesByCode.Add((int)field.GetValue(null), field.Name);
                }

                // Only two levels of nesting are scanned, for example API.Authorization and
                // Connector.FTP. Constants placed one level deeper would never be found by name.
                foreach (var type in mainType.GetNestedTypes())
                {
                    // Any() only decides whether a second level exists. In the shown layout, only
                    // API and Connector have sub-structs; every other struct goes straight to its
                    // own fields.
                    if (type.GetNestedTypes().Any())
                    {
                        // Sub-structs are registered before the fields of their parent struct.
                        // Where values collide, the one found first wins.
                        foreach (var subType in type.GetNestedTypes())
                        {
                            // For API this loop finds all of the API constants, because API
                            // declares none of its own and the field loop below finds nothing for
                            // it. For Connector, the FTP and Google codes (11000-11014, 11021) are
                            // added here and its four own codes afterwards.
                            foreach (var field in subType.GetFields())
                            {
                                // Unlike the top-level loop, this catch also swallows an
                                // InvalidCastException, so a nested field that is not an int is
                                // skipped instead of ending the whole scan.
                                try
                                {
                                    // A code already in the map makes Add throw, and the catch
                                    // drops it. The earlier name is kept and the duplicate is
                                    // skipped silently. For example, WorkerInternalTasks has 471
                                    // twice, and only the first name stays mapped.
                                    enumNamesByCode.Add((int)field.GetValue(null), field.Name);
                                }
                                catch (Exception) {}
                            }
                        }
                    }

                    // GetFields with no binding flags returns only public fields, so private or
                    // internal members of a struct are not indexed. Methods such as
                    // DataHook.IsUnknownError are not fields and are ignored.
                    foreach (var field in type.GetFields())
                    {
                        // Top-level constants are already in the map by the time this runs, so a
                        // nested constant that reused a general value such as 13 would lose to the
                        // top-level name.
                        try
                        {
                            // Same duplicate rule as for sub-structs: the first name registered
                            // for a value keeps it.
                            enumNamesByCode.Add((int)field.GetValue(null), field.Name);
                        }
                        catch (Exception) { }
                    }
                }
                // The field is assigned only after both loops finish, so a call that finds it
                // non-null always sees a complete map. If the top-level loop throws, the field
                // stays null and the next call runs the scan again.
                _EnumNamesByCode = enumNamesByCode;
            }

            // TryGetValue leaves name null for an unmapped code, so callers must handle a null
            // return.
            _EnumNamesByCode.TryGetValue(errorCode, out var name);
            // Traces through the map: 3602 gives "AccessTokenExpired", 11000 gives
            // "UnableToConnectToFTPServer", 0 gives "Success", and 3, which no constant uses,
            // gives null.
            return name;
        }

        /// <summary>
        /// Decides whether a code counts as an unexpected or unknown failure rather than a known,
        /// explained one.
        /// </summary>
        public static bool IsUnknownError(int errorCode)
        {
            // UnknownError (1) and UnexpectedSituation (7) are always treated as unknown.
            if (errorCode == ErrorCodes.UnknownError)
                return true;

            // This check runs before the range test, so 7 is treated as unknown even though its
            // name, UnexpectedSituation, does not contain "Unknown".
            if (errorCode == ErrorCodes.UnexpectedSituation)
                return true;

            // Outside 700-800 the answer comes from the constant name, and an unmapped code gives
            // null, which ?? true turns into unknown. Traces: 3 returns true; 1200
            // (UnknownConvertError) and 902 (UnknownFileType) return true; 3602
            // (AccessTokenExpired) returns false. Contains is an ordinal, case-sensitive search,
            // so only the exact text "Unknown" matches. The bounds are inclusive, so 800 also
            // returns false here even though it has no constant.
            if (errorCode < 700 || errorCode > 800)
                return GetEnumNameByCode(errorCode)?.Contains("Unknown") ?? true;

            // Only Formula codes (700-800) reach this point; they are known errors, since their
            // "Unknown..." names describe user mistakes.
            return false;
        }

        /// <summary>
        /// Zero means success. The top-level general codes run from 0 to 99, with gaps (3, 9, 53,
        /// 68, 69, 95, 96) left unassigned.
        /// </summary>
        public const int Success = 0;
        /// <summary>
        /// This value is written twice: as this constant, used by the fixed checks in both
        /// IsUnknownError methods, and as the literal key "ErrorCode0001" in the GetMessage
        /// fallback. Changing it here does not change that key.
        /// </summary>
        public const int UnknownError = 1;
        public const int AccountTypeHasNoSufficientPermissions = 2;
        public const int TaskAborted = 4;
        public const int TaskTerminated = 5;
        public const int BlockingTaskInterupted = 6;
        /// <summary>
        /// Both unknown checks compare against this value directly. For other codes outside 700-800
        /// the result depends only on the name.
        /// </summary>
        public const int UnexpectedSituation = 7;
        public const int ConfigurationValueNotSet = 8;
        public const int ResourceLocked = 10;
        public const int PermissionInsufficient = 11;
        /// <summary>
        /// The bare name QuotaReached is also used by DataConnection (607) and DataHook (15018).
        /// GetEnumNameByCode returns the same string for all three, so a caller needing the area
        /// must keep the number.
        /// </summary>
        public const int QuotaReached = 12;
        /// <summary>
        /// GetMessage(13) reads the key "ErrorCode0013". Every top-level code pads to four digits
        /// in the same way.
        /// </summary>
        public const int NotFound = 13;
        public const int SessionKeyRequired = 14;
        public const int SessionKeyNotFound = 15;
        public const int UserInactive = 16;
        public const int UserHasNoRole = 17;
        public const int MustBeSystemAdmin = 18;
        public const int SubscriptionTypeTooLow = 19;
        public const int RolePermissionNotFound = 20;
        public const int NameIsNotUnique = 21;
        public const int NameIsRequired = 22;
        public const int RegionDatabaseIsNotActive = 23;
        public const int UserDataLoginNotSet = 24;
        public const int ObjectMustHaveAnOwner = 25;
        public const int SecurityIsManagedByTeamFolder = 26;
        public const int ValueIsNotAcceptable = 27;
        public const int ObjectIsInUse = 28;
        public const int ObjectIsLocked = 29;
        /// <summary>
        /// The name AccountNotFound is reused by WorkerInternalTasks (430) and PowerBIConnector
        /// (18002), so the string from GetEnumNameByCode does not tell these three apart.
        /// </summary>
        public const int AccountNotFound = 30;
        public const int AccountParameterNotFound = 31;
        public const int AlertNotFound = 32;
        public const int BinderNotFound = 33;
        public const int InsightNotFound = 34;
        public const int DashboardNotFound = 35;
        /// <summary>
        /// DataProcessor reuses the names DataCloneNotFound, DataConnectionNotFound and
        /// DataLoaderNotFound at 284-286. The general codes here are 37, 36 and 42.
        /// </summary>
        public const int DataConnectionNotFound = 36;
        public const int DataCloneNotFound = 37;
        public const int DataCloneColumnNameNotFound = 38;
        public const int DataCloneHistoryNotFound = 39;
        public const int DataFlowNotFound = 40;
        public const int DataFlowHistoryNotFound = 41;
        public const int DataLoaderNotFound = 42;
        public const int DataStreamNotFound = 43;
        public const int DocumentNotFound = 44;
        public const int ExportNotFound = 45;
        public const int FileNotFound = 46;
        public const int FolderNotFound = 47;
        public const int FunctionNotFound = 48;
        public const int ProspectNotFound = 49;
        public const int ReportNotFound = 50;
        public const int RoleNotFound = 51;
        public const int ScheduleNotFound = 52;
        /// <summary>
        /// The value 53 is skipped, so GetEnumNameByCode(53) returns null and IsUnknownError(53)
        /// returns true.
        /// </summary>
        public const int TeamNotFound = 54;
        public const int TeamParameterNotFound = 55;
        /// <summary>
        /// WorkerInternalTasks.UserNotFound (462) shares this name with a different value.
        /// </summary>
        public const int UserNotFound = 56;
        public const int UserParameterNotFound = 57;
        public const int ViewNotFound = 58;
        public const int WorkerTaskNotFound = 59;
        public const int SupportTicketNotFound = 60;
        public const int DataCloneColumnNotFound = 61;
        public const int DashboardWidgetNotFound = 62;
        public const int LiveLinkNotFound = 63;
        public const int LiveLinkParametersNotFound = 64;
        public const int ApiApplicationNotFound = 65;
        public const int ObjectPackageNotFound = 66;
        public const int ObjectPackageVersionNotFound = 67;
        /// <summary>
        /// 68 and 69 have no constant. Like every unassigned value outside 700-800, they count as
        /// unknown in both checks.
        /// </summary>
        public const int IncompatibleTableType = 70;
        public const int UnsupportedDataType = 71;
        public const int InvalidPasswordStrength = 72;
        public const int InvalidValueFor = 73;
        public const int PasswordIsPwned = 74;
        public const int FeatureNotEnabled = 75;
        public const int DependencyFound = 76;
        public const int UserNotLicensed = 77;
        public const int LockDownEnabled = 78;
        public const int AdminIPAddressMismatch = 79;
        public const int MissingField = 80;
        public const int InvalidEmail = 81;
        public const int PasswordIsEmail = 82;
        /// <summary>
        /// This general not-found code is separate from the DataHook struct, whose codes start at
        /// 15000. DataHook.DataHookHistoryNotFound (15003) is a different code in that struct.
        /// </summary>
        public const int DataHookNotFound = 83;
        public const int MenuNotFound = 84;
        public const int ProjectNotFound = 85;
        public const int ConnectorNotFound = 86;
        public const int CreditNoteNotFound = 87;
        public const int DatabaseNotFound = 88;
        public const int InternalUserNotFound = 89;
        public const int InvoiceNotFound = 90;
        public const int LoginAnnouncementNotFound = 91;
        public const int HelpFunctionNotFound = 92;
        public const int SubscriptionTemplateNotFound = 93;
        public const int HelpItemNotFound = 94;

        /// <summary>
        /// 97 to 99 sit at the top of the general range and stay apart from the object-not-found
        /// codes below them.
        /// </summary>
        public const int SQLError = 97;
        /// <summary>
        /// None of 97-99 contain "Unknown", so IsUnknownError returns false for them. For example,
        /// CustomError (99) is reported as a known error.
        /// </summary>
        public const int NotImplemented = 98;
        public const int CustomError = 99;

        /// <summary>
        /// DataHook codes use the 15000 range.
        /// </summary>
        public struct DataHook
        {
            /// <summary>
            /// NotEnabled and UrlNotUnique repeat the names of DataStream codes 1000 and 1001, so
            /// the reverse lookup gives the same string for 15000 and 1000.
            /// </summary>
            public const int NotEnabled = 15000;
            public const int UrlNotUnique = 15001;
            /// <summary>
            /// No DataHook constant name contains "Unknown", so DataHook.IsUnknownError returns
            /// false for each code from 15000 to 15020.
            /// </summary>
            public const int NoMethodsAvailable = 15002;
            public const int DataHookHistoryNotFound = 15003;
            public const int InvalidSignature = 15004;
            public const int EmptyActionSettings = 15005;
            public const int ActionSettingsInvalidTable = 15006;
            public const int ActionSettingsEmptyTableMapping = 15007;
            public const int ActionSettingsInvalidTableMapping = 15008;
            public const int EmptyPostActionSettings = 15009;
            public const int PostActionSettingsInvalidDataFlow = 15010;
            public const int CannotProcessBody = 15011;
            public const int ProcessTimeOut = 15012;
            public const int UnableToQueueTask = 15013;
            public const int UnableToCreateDataHookHistory = 15014;
            public const int UnableToSaveDataHookHistoryData = 15015;
            public const int UnableToComputeRequestData = 15016;
            public const int UnableToComputeMacro = 15017;
            public const int QuotaReached = 15018;
            public const int ActionSettingsInvalidProcessMode = 15019;
            /// <summary>
            /// GetMessage(15020) reads "ErrorCode15020". The 0000 format sets a minimum width and
            /// does not truncate five-digit codes.
            /// </summary>
            public const int PostActionSettingsInvalidSchedule = 15020;

            /// <summary>
            /// Variant of IsUnknownError used for data hook results. It has no range check, so any
            /// code whose constant name contains "Unknown" counts as unknown. For example,
            /// Connector.UnknownConnectorException (10000) returns true.
            /// </summary>
            public static bool IsUnknownError(int errorCode)
            {
                // Unlike the outer IsUnknownError, this method makes no exception for Formula
                // codes: 702 (UnknownCultureCode) returns true here but false from
                // ErrorCodes.IsUnknownError.
                if (errorCode == ErrorCodes.UnknownError)
                    return true;
                // These two fixed checks mirror the outer method. If nothing has built the shared
                // name cache yet, the GetEnumNameByCode call below builds it.
                if (errorCode == ErrorCodes.UnexpectedSituation)
                    return true;
                // A code with no constant at all also counts as unknown, because a null name falls
                // through to true. For example, an unassigned value such as 3 returns true.
                return ErrorCodes.GetEnumNameByCode(errorCode)?.Contains("Unknown") ?? true;
            }
        }

        /// <summary>
        /// Public API errors use the 3000-3799 range, split into sub-structs by resource. These
        /// sub-structs are picked up by the second level of the reflection scan.
        /// </summary>
        public struct API
        {
            /// <summary>
            /// Account sits at 3230, inside the gap between the DataLoader (3200) and Role (3250)
            /// blocks.
            /// </summary>
            public struct Account
            {
                /// <summary>
                /// GetEnumNameByCode(3230) returns "AccountSubscriptionExpired". This block shares
                /// only its struct name with the top-level Account struct (4000-4060), not any
                /// values.
                /// </summary>
                public const int AccountSubscriptionExpired = 3230;
            }

            /// <summary>
            /// 3721 sits between API.DataFlow (3701-3703) and API.DataScript (3731-3733) in the
            /// 3700s, which several API sub-structs share.
            /// </summary>
            public struct Authentication
            {
                public const int EmailPasswordAuthenticationCannotBeDeleted = 3721;
            }

            /// <summary>
            /// Authorization codes run from 3600 to 3617 in one contiguous block.
            /// </summary>
            public struct Authorization
            {
                /// <summary>
                /// None of the names from 3600 to 3617 contain "Unknown", so IsUnknownError returns
                /// false for each of them.
                /// </summary>
                public const int ScheduledMaintenance = 3600;
                /// <summary>
                /// GetMessage(3601) reads the key "ErrorCode3601". Four-digit codes need no
                /// padding.
                /// </summary>
                public const int AccessTokenNotValid = 3601;
                public const int AccessTokenExpired = 3602;
                public const int NoAuthorizationMethod = 3603;
                public const int OnlyOneAuthorizationMethodAllowed = 3604;
                public const int InvalidAuthorizationHeader = 3605;
                public const int InvalidBasicAuthentication = 3606;
                public const int InvalidBasicAuthenticationWithSSO = 3607;
                public const int InvalidUserCredentials = 3608;
                public const int InvalidAPIKey = 3609;
                public const int AppDisabled = 3610;
                public const int AccountLockedOrDeleted = 3611;
                public const int AccountIsDataLocked = 3612;
                public const int InvalidAuthorizationMethod = 3613;
                public const int IPAddressNotAllowed = 3614;
                public const int SystemKeyNotProvided = 3615;
                public const int InvalidSystemKey = 3616;
                public const int AccountNotAllowToAccessAPI = 3617;
            }

            /// <summary>
            /// API.Dashboard (3400-3401) and the top-level Dashboard (18051-18052) share a struct
            /// name but no values or constant names.
            /// </summary>
            public struct Dashboard
            {
                public const int SnapshotNotReady = 3400;
                public const int ThumbnailNotReady = 3401;
            }

            /// <summary>
            /// API.DataFlow starts at 3701, and 3700 has no constant, so the reverse lookup returns
            /// null for 3700.
            /// </summary>
            public struct DataFlow
            {
                public const int NodeIdIsNotUnique = 3701;
                public const int AnnotationIdIsNotUnique = 3702;
                public const int AnnotationNotFound = 3703;
            }

            /// <summary>
            /// DataLoaderConnectionFound (3200) is the only API DataLoader code. The top-level
            /// DataLoader struct uses 100-160 instead.
            /// </summary>
            public struct DataLoader
            {
                public const int DataLoaderConnectionFound = 3200;
            }

            /// <summary>
            /// The names InputDoesNotExist and OutputDoesNotExist differ from
            /// DataScript.InputNotFound and OutputNotFound (16012-16013), so these API codes can be
            /// told apart by name.
            /// </summary>
            public struct DataScript
            {
                public const int InputDoesNotExist = 3731;
                public const int OutputDoesNotExist = 3732;
                public const int ParameterDoesNotExist = 3733;
            }

            public struct FileStorage
            {
                public const int NoFileProvided = 3750;
            }

            /// <summary>
            /// Global validation codes for the API occupy 3000-3029.
            /// </summary>
            public struct Global
            {
                /// <summary>
                /// Codes run from 3000 to 3029 with no gaps, so GetEnumNameByCode returns a name
                /// for every value in that span.
                /// </summary>
                public const int InvalidVersion = 3000;
                public const int InvalidScopes = 3001;
                public const int InvalidPermission = 3002;
                public const int InvalidPayload = 3003;
                public const int InvalidProperty = 3004;
                public const int InvalidValue = 3005;
                public const int MultipleAPIVersion = 3006;
                public const int NotUpdatable = 3007;
                public const int InvalidDataType = 3008;
                public const int ItemNotFound = 3009;
                public const int ValueRequiredOnEqual = 3010;
                public const int ValueOutsideRange = 3011;
                public const int ValueTooLow = 3012;
                public const int ValueTooHigh = 3013;
                public const int ValueRequiredOnDiffer = 3014;
                public const int InvalidNeutralCulture = 3015;
                public const int InvalidIanaTimeZone = 3016;
                public const int InvalidValueLength = 3017;
                /// <summary>
                /// QuotaExceeded is a different name from QuotaReached (12, 607, 15018), so the
                /// name identifies this code.
                /// </summary>
                public const int QuotaExceeded = 3018;
                public const int ExpectedBase64String = 3019;
                public const int ExpectedHexadecimalString = 3020;
                public const int ExpectedXmlString = 3021;
                public const int APIVersionRequired = 3022;
                public const int InvalidPropertyType = 3023;
                public const int MaximumPayloadSizeReached = 3024;
                public const int MaximumPayloadRowsReached = 3025;
                public const int PropertiesNotCompatible = 3026;
                public const int ComparatorBoundariesReached = 3027;
                public const int ExpectedRGBString = 3028;
                public const int ExpectedRGBAString = 3029;
            }

            /// <summary>
            /// Media.NoFileProvided (3650) and FileStorage.NoFileProvided (3750) share a name but
            /// not a value, so name lookup returns the same string for both.
            /// </summary>
            public struct Media
            {
                public const int NoFileProvided = 3650;
            }

            public struct Object
            {
                /// <summary>
                /// ObjectNotFound sits alone at 3451. The values 3450 and 3452-3469 have no
                /// constant.
                /// </summary>
                public const int ObjectNotFound = 3451;
            }

            public struct Role
            {
                public const int RoleInvalidUsers = 3250;
                public const int InvalidRolesPermissions = 3251;
                public const int RoleInUse = 3252;
                public const int RoleIsSystem = 3253;
                public const int RoleNeeded = 3254;
            }

            public struct ScheduleTask
            {
                public const int ScheduleTasksDuplicateNames = 3350;
            }

            public struct Security
            {
                /// <summary>
                /// The names from 3100 to 3103 contain no "Unknown", so both unknown checks return
                /// false for them.
                /// </summary>
                public const int SecurityRequired = 3100;
                public const int SecurityIdDuplicate = 3101;
                public const int SecurityNotAllowed = 3102;
                public const int SecurityInvalidOwnerType = 3103;
            }

            /// <summary>
            /// 3302 is unused between TableInUse and MethodOnlyAllowedOnTable.
            /// </summary>
            public struct Table
            {
                /// <summary>
                /// ViewInError and ViewSourceNotFound sit in the Table block rather than in
                /// API.View (3150-3151). The lookup result carries no struct name, so this grouping
                /// only affects the numbers.
                /// </summary>
                public const int NotRefreshable = 3300;
                public const int TableInUse = 3301;
                public const int MethodOnlyAllowedOnTable = 3303;
                public const int ViewInError = 3304;
                public const int ViewSourceNotFound = 3305;
            }

            /// <summary>
            /// The User block spans two ranges: 3470-3471 for passwords and 3500 for the
            /// subscription limit.
            /// </summary>
            public struct User
            {
                public const int InvalidUserPassword = 3470;
                public const int AlreadyUsedPassword = 3471;
                /// <summary>
                /// OverSubscriptionLimit (3500) leaves 3472-3499 unassigned in this block.
                /// </summary>
                public const int OverSubscriptionLimit = 3500;
            }

            public struct View
            {
                /// <summary>
                /// DependenciesFound (3150) differs by a few letters from the top-level
                /// DependencyFound (76), so the two names returned for these codes are distinct
                /// strings.
                /// </summary>
                public const int DependenciesFound = 3150;
                public const int CacheRunning = 3151;
            }
        }

        /// <summary>
        /// Account codes use 4000-4060. 4001, 4004 and 4005 are unassigned.
        /// </summary>
        public struct Account
        {
            /// <summary>
            /// EmailIsNotUnique (4000) and EmailNotUnique (4027) are separate codes with
            /// near-identical names. Name lookups return different strings, so callers matching on
            /// the text must spell them exactly.
            /// </summary>
            public const int EmailIsNotUnique = 4000;
            public const int OwnershipTransferError = 4002;
            public const int UserOwnsObjects = 4003;
            public const int InvalidExternalUrl = 4006;
            public const int MissingMenu = 4007;
            public const int EmptyCompanyName = 4008;
            public const int DataLoaderConnectionFailed = 4009;
            public const int SamlMetadataNoFileProvided = 4010;
            public const int InvalidDomainName = 4011;
            public const int NoCertificateFileProvided = 4012;
            public const int NoCertificatePasswordProvided = 4013;
            public const int NoDomainProvided = 4014;
            public const int EmptyEmailAddress = 4015;
            public const int EmptyDisplayName = 4016;
            public const int EmptyDisplayNameOrEmail = 4017;
            public const int DomainNotAvailable = 4018;
            public const int ErrorHostnameBinding = 4019;
            public const int AccountOwnerAlreadyExist = 4020;
            public const int AccountAlreadyMarkedForHardDeletion = 4021;
            public const int AccountAlreadyMarkedForDeletion = 4022;
            public const int AccountHasInvoices = 4023;
            public const int AccountOwnerIdOrEmailMustBeSetOnUpdate = 4024;
            public const int AccountSubscriptionNotFound = 4025;
            public const int NotEnoughLicenses = 4026;
            public const int EmailNotUnique = 4027;
            public const int TooManyUnlicensedUsers = 4028;
            public const int SubscriptionUpgradePrerequisitesNotMet = 4029;
            public const int BraintreeError = 4030;
            public const int PaymentMethodNotAllowed = 4031;
            public const int InvalidCreditCard = 4032;
            public const int ThreeDSecureFailed = 4033;
            public const int PaymentFailed = 4034;
            public const int MissingPaymentMethod = 4035;
            public const int MissingBillingAddress = 4036;
            public const int NotAllowedToChangeSubscription = 4037;
            public const int InvalidSubscription = 4038;
            public const int CantChangeCurrencyCode = 4039;
            public const int SSOEnabled = 4040;
            /// <summary>
            /// IsLocked and IsDataLocked (4041-4042) differ in value and name from
            /// API.Authorization.AccountLockedOrDeleted (3611) and AccountIsDataLocked (3612).
            /// </summary>
            public const int IsLocked = 4041;
            public const int IsDataLocked = 4042;
            public const int IPAddressNotFound = 4043;
            public const int InvalidCaptcha = 4044;
            /// <summary>
            /// User.AlreadyActivated (4509) has the same name, so GetEnumNameByCode returns
            /// "AlreadyActivated" for both 4045 and 4509.
            /// </summary>
            public const int AlreadyActivated = 4045;
            public const int ActivationEmailResent = 4046;
            public const int InvalidActivationCode = 4047;
            public const int GeocodingLimitReached = 4048;
            public const int AICreditsLimitReached = 4049;
            public const int DataRefreshesLimitReached = 4050;
            public const int NoAICredits = 4051;
            public const int ScriptCreditsLimitReached = 4052;

            /// <summary>
            /// The blank line is only layout. 4053-4060 continue the numbering after 4052 with no
            /// gap.
            /// </summary>
            public const int AuthenticationMethodNotFound = 4053;
            public const int AuthenticationMethodIsDisabled = 4054;
            public const int AuthenticationMethodCantBeDisabled = 4055;
            public const int AuthenticationMethodNeedsToBeValidated = 4056;
            public const int AuthenticationMethodUserNeedPassword = 4057;
            public const int AuthenticationMethodInUse = 4058;
            public const int AuthenticationMethodAllowNewUsersMustBeUnique = 4059;
            public const int AuthenticationMethodCantBeDeleted = 4060;
        }

        public struct Application
        {
            /// <summary>
            /// 6000 and 6001 have no neighbours. Values from 6002 to 6999 have no constant and
            /// return null from the name lookup.
            /// </summary>
            public const int SignupNotAllowed = 6000;
            public const int OnlyValidBusinessEmail = 6001;
        }

        public struct Binder
        {
            /// <summary>
            /// None of the names from 7000 to 7003 contain "Unknown", so both unknown checks return
            /// false for them.
            /// </summary>
            public const int TooManyDefaultTabs = 7000;
            public const int LiveLinkUrlAlreadyExists = 7001;
            public const int BinderTabNotFound = 7002;
            public const int BinderWithoutDashboard = 7003;
        }

        /// <summary>
        /// Connector codes start at 10000. The FTP sub-struct continues at 11000 and the Google
        /// sub-struct at 11021.
        /// </summary>
        public struct Connector
        {
            /// <summary>
            /// The name contains "Unknown", so DataHook.IsUnknownError treats this code as unknown.
            /// </summary>
            public const int UnknownConnectorException = 10000;
            /// <summary>
            /// The name scan adds Connector's own codes after FTP and Google, but none of their
            /// values collide, so that order has no effect here.
            /// </summary>
            public const int ReadWriteOperationTimeout = 10001;
            public const int ActionCannotBeDoneBecauseConnectorState = 10002;
            public const int MissingSSLCertificateOnServer = 10003;

            public struct FTP
            {
                /// <summary>
                /// FTP codes 11000-11014 are indexed by the second-level scan. Moving FTP one level
                /// deeper would make all fifteen return null from GetEnumNameByCode, and so count
                /// as unknown.
                /// </summary>
                public const int UnableToConnectToFTPServer = 11000;
                public const int UnableToAuthenticateToFTPServer = 11001;
                public const int UnableToWriteFileToFTPServer = 11002;
                public const int UnableToDeleteFileFromFTPServer = 11003;
                public const int UnableToOpenDirectory = 11004;
                public const int UnableToAccessUserHomeDirectory = 11005;
                public const int UnableToAccessDirectoryProperties = 11006;
                public const int UnableToMoveFile = 11007;
                public const int FileDoesNotExist = 11008;
                public const int FileAlreadyExist = 11009;
                public const int InvalidSSHKey = 11010;
                public const int ConnectToSFTPViaFTPProtocol = 11011;
                public const int ConnectToFTPViaSFTPProtocol = 11012;
                public const int UnableToDisconnectFromFTPServer = 11013;
                public const int UnableToDisconnectFromSFTPServer = 11014;
            }

            public struct Google
            {
                /// <summary>
                /// 11015-11020 are unassigned between the FTP block and this code.
                /// </summary>
                public const int GoogleDriveAppsDisabled = 11021;
            }
        }

        /// <summary>
        /// Convert codes occupy 1200-1208. 1207 is unassigned.
        /// </summary>
        public struct Convert
        {
            /// <summary>
            /// UnknownConvertError (1200) contains "Unknown", so IsUnknownError(1200) returns true,
            /// while ToBoolean (1201) through ToGuid (1208) return false.
            /// </summary>
            public const int UnknownConvertError = 1200;
            public const int ToBoolean = 1201;
            public const int ToInteger = 1202;
            public const int ToNumber = 1203;
            public const int ToDate = 1204;
            public const int ToTime = 1205;
            public const int ToDateTime = 1206;
            public const int ToGuid = 1208;
        }

        /// <summary>
        /// Dashboard codes sit at 18051 and up, next to PowerBIConnector at 18001-18003.
        /// </summary>
        public struct Dashboard
        {
            public const int LiveLinkSessionEnforced = 18051;
            public const int LiveLinkCanOnlyBePrivate = 18052;
        }

        public struct DataClone
        {
            public const int CannotRefreshSmartView = 9500;
            public const int UnavailableRefreshMode = 9501;
            public const int DataCloneEmpty = 9502;
            /// <summary>
            /// DataHistoryNotFound is a different name from the general DataCloneHistoryNotFound
            /// (39).
            /// </summary>
            public const int DataHistoryNotFound = 9503;
            public const int InvalidDornetorId = 9504;
            public const int DuplicateDornetorId = 9505;
            public const int NewRowIsEmpty = 9506;
        }

        /// <summary>
        /// DataConnection codes use 601-610, just above DataConnectionBroker at 550-553.
        /// </summary>
        public struct DataConnection
        {
            /// <summary>
            /// The block starts at 601, leaving 600 unassigned. GetMessage(600) returns the
            /// unknown-error text unless the resources hold ErrorCode0600.
            /// </summary>
            public const int InvalidConnectionProperties = 601;
            public const int InvalidConnectionType = 602;
            public const int InvalidAuthenticationType = 603;
            public const int Running = 604;
            public const int UnsupportedRefreshMode = 605;
            public const int CustomDataCannotBeRefreshed = 606;
            /// <summary>
            /// The reverse lookup returns "QuotaReached" for 607, just as for 12 and 15018.
            /// </summary>
            public const int QuotaReached = 607;
            public const int UnableToRevokeAccess = 608;
            public const int UnableToRetrieveTables = 609;
            public const int InvalidConnectionState = 610;
        }

        public struct DataConnectionBroker
        {
            /// <summary>
            /// No broker name contains "Unknown", so both checks treat 550-553 as known errors.
            /// </summary>
            public const int NoConnection = 550;
            public const int ConnectorIsNotCompatible = 551;
            public const int ConnectionTypeDoesNotMatch = 552;
            public const int BrokerInBroker = 553;
        }

        /// <summary>
        /// The 500-511 range is shared between DataDuplicator (500-501) and DataSnapshot (510-511).
        /// </summary>
        public struct DataDuplicator
        {
            /// <summary>
            /// UnknownErrorInDataDuplicator (500) and both DataSnapshot codes (510, 511) have names
            /// starting with "Unknown", so IsUnknownError returns true for all three.
            /// ErrorDuplicatingData (501) returns false.
            /// </summary>
            public const int UnknownErrorInDataDuplicator = 500;
            public const int ErrorDuplicatingData = 501;
        }

        /// <summary>
        /// DataFlow codes use 2000-2671, grouped by hundreds and tens per node kind. For example,
        /// 2500s are input settings and 2640s are merge settings.
        /// </summary>
        public struct DataFlow
        {
            /// <summary>
            /// The three codes 2000-2002 have names containing "Unknown", so name-based checks
            /// treat them as unknown.
            /// </summary>
            public const int UnknownDataFlowError = 2000;
            public const int UnknownPreprocessError = 2001;
            public const int UnknownProcessError = 2002;
            /// <summary>
            /// Most values between 2003 and 2100 are unassigned. GetEnumNameByCode(2050), for
            /// example, returns null, and both unknown checks return true.
            /// </summary>
            public const int NoNode = 2003;
            public const int InvalidNode = 2100;
            public const int NodeNotFound = 2101;
            /// <summary>
            /// DataTransform.SqlException (818) has the same name, so the returned string alone
            /// does not show which area the code came from.
            /// </summary>
            public const int SqlException = 2102;
            public const int OutputDataCloneAlreadySelected = 2104;
            public const int LanguageNotSet = 2105;
            public const int TextTooLongForLanguageAPI = 2106;
            public const int RequiresNodeSource = 2202;
            public const int TooMuchSources = 2203;
            public const int SourceNotFound = 2204;
            public const int InvalidSource = 2205;
            public const int InvalidAsSource = 2206;
            /// <summary>
            /// CircularReferencesNotAllowed at 2643 is repeated by MergeDesigner at 17005, while
            /// this code's name, CircularDependencyDetected, is unique.
            /// </summary>
            public const int CircularDependencyDetected = 2207;
            public const int SourceNodeColumnNotFound = 2208;
            public const int RequiresMoreSources = 2209;
            public const int NoColumnSelected = 2300;
            public const int InvalidColumnName = 2301;
            public const int IncompatibleColumnType = 2303;
            public const int OutputColumnNotSet = 2304;
            public const int OutputTableNotSet = 2400;
            public const int OutputTableNotFound = 2401;
            public const int OutputColumnNotFound = 2402;
            public const int OutputColumnTypeIsNotCompatible = 2403;
            public const int OutputTargetMustBeATable = 2404;
            /// <summary>
            /// MergeDesigner repeats three input names: InputTableNotFound (17008),
            /// InputTargetMustBeATable (17009) and InputColumnNotFound (17010).
            /// </summary>
            public const int InputTableNotSet = 2500;
            public const int InputTableNotFound = 2501;
            public const int InputColumnNotFound = 2502;
            public const int InputTargetMustBeATable = 2503;
            public const int GroupedValuesNotSet = 2530;
            public const int MissingJoinCondition = 2540;
            public const int JoinConditionColumnNotSet = 2541;
            public const int JoinConditionSourceNotSet = 2542;
            public const int MissingSplitDelimiter = 2550;
            public const int InvalidSplitDelimiter = 2551;
            public const int AggregateTableNotSet = 2560;
            public const int AggregateColumnsNotSet = 2561;
            public const int LookupTableNotSet = 2570;
            public const int LookupColumnNotSet = 2571;
            public const int MatchingColumnNotSet = 2572;
            public const int LookupValuesNotSet = 2573;
            public const int StandardizeDataRulesNotSet = 2590;
            public const int CombineTablesNoColumnsSet = 2600;
            public const int CombineTablesMismatchedColumn = 2601;
            public const int PivotedValuesNotSet = 2610;
            public const int InvalidPivotColumnName = 2620;
            public const int InvalidValueColumnName = 2621;
            public const int ColumnMustContainJSON = 2630;
            public const int JSONColumnsNotSet = 2631;
            public const int JSONNodeNotSet = 2632;
            public const int JSONPathIsNotValid = 2633;
            /// <summary>
            /// The merge group starts at 2641, and 2640 is unassigned.
            /// </summary>
            public const int TargetCannotBeSource = 2641;
            public const int ConnectionIsBroken = 2642;
            public const int CircularReferencesNotAllowed = 2643;
            public const int OnlyOneTableCanBeTheMain = 2644;
            public const int MergeMissingJoin = 2645;
            public const int MergeMissingJoinCondition = 2646;
            public const int TableAliasMustBeUnique = 2647;
            public const int GeocodeInputColumnNotSet = 2651;
            public const int GeocodeOutputColumnNotSet = 2652;
            /// <summary>
            /// No DataFlow name above 2002 contains "Unknown", so 2003 through 2671 count as known
            /// errors in both checks.
            /// </summary>
            public const int AIServiceRejectedRequest = 2661;
            public const int AIServiceProcessFailed = 2662;
            public const int AskAIPromptNotSet = 2671;
        }

        /// <summary>
        /// DataLoader codes use 100-160. 128, 129 and 132-149 are unassigned.
        /// </summary>
        public struct DataLoader
        {
            /// <summary>
            /// No DataLoader name contains "Unknown", so IsUnknownError returns false for each code
            /// from 100 to 160, including the ...Failed codes.
            /// </summary>
            public const int InvalidArguments = 100;
            public const int InitializationFailed = 101;
            public const int WritingDataToWebServiceFailed = 102;
            public const int AccessDataLoadInitializationFailed = 103;
            public const int AccessDataLoadLoopFailed = 104;
            public const int LDAPDataLoadInitializationFailed = 105;
            public const int LDAPDataLoadLoopFailed = 106;
            public const int MySQLDataLoadInitializationFailed = 107;
            public const int MySQLDataLoadLoopFailed = 108;
            public const int ODBCDataLoadInitializationFailed = 109;
            public const int ODBCDataLoadLoopFailed = 110;
            public const int OracleDataLoadInitializationFailed = 111;
            public const int OracleDataLoadLoopFailed = 112;
            public const int SQLServerDataLoadInitializationFailed = 113;
            public const int SQLServerDataLoadLoopFailed = 114;
            public const int DataLoaderVersionIsOudated = 115;
            public const int FailedToReportSuccess = 116;
            public const int ColumnsNameNotUnique = 117;
            public const int TokenIsNotValid = 118;
            public const int MongoDBDataLoadInitializationFailed = 119;
            public const int MongoDBDataLoadLoopFailed = 120;
            public const int MariaDBDataLoadInitializationFailed = 121;
            public const int MariaDBDataLoadLoopFailed = 122;
            public const int PostgreSQLDataLoadInitializationFailed = 123;
            public const int PostgreSQLDataLoadLoopFailed = 124;
            public const int CassandraDataLoadInitializationFailed = 125;
            public const int CassandraDataLoadLoopFailed = 126;
            public const int CannotProcessDataBecauseAutoUpdating = 127;
            public const int AmazonRedshiftDataLoadInitializationFailed = 130;
            public const int AmazonRedshifteDataLoadLoopFailed = 131;

            /// <summary>
            /// 150-151 start a new group after the unassigned 132-149. 152-159 are also unassigned
            /// before 160.
            /// </summary>
            public const int SecurityTokenAlreadyUsed = 150;
            public const int InvalidThreads = 151;

            public const int DataLoadTableAlreadyExists = 160;

        }

        /// <summary>
        /// DataProcessor codes use 201-305. 213, 214, 216, 261 and 292-300 are unassigned.
        /// </summary>
        public struct DataProcessor
        {
            /// <summary>
            /// Codes begin at 201, so 161-200 hold no constant and GetEnumNameByCode(200) returns
            /// null.
            /// </summary>
            public const int CouldNotGetDataMergeData = 201;
            public const int UnableToConnectToDataLoaderService = 202;
            public const int ErrorRetrievingUserInfo = 203;
            public const int ErrorRetrievingDataInfo = 204;
            public const int CouldNotConnectToDatabase = 205;
            public const int UnknownErrorGettingFileFromCloud = 206;
            public const int NoUpdateKeySet = 207;
            public const int UnknownErrorExtractingDataFromFile = 208;
            public const int FileDataImportPreparationFailed = 209;
            public const int DataLoaderDataImportPreparationFailed = 210;
            public const int SalesforceAPINotEnabled = 211;
            /// <summary>
            /// Many codes in this block start with "UnknownError", which makes
            /// DataHook.IsUnknownError report them as unknown.
            /// </summary>
            public const int UnknownErrorGettingDataFromGoogleAnalytics = 212;
            public const int UnknownErrorGettingDataFromSurveyMonkey = 215;
            public const int UnknownErrorGettingDataFromGoogleSheets = 217;
            public const int UnknownErrorGettingDataFromSmartsheet = 218;
            public const int UnknownErrorGettingDataFromRSS = 219;
            public const int UnknownErrorGettingDataFromWebService = 220;
            /// <summary>
            /// WebDataImportPreparationFailed (221) counts as a known error, while 220 just above
            /// it counts as unknown. The split follows the name alone.
            /// </summary>
            public const int WebDataImportPreparationFailed = 221;
            public const int UnableToDetermineDataSchema = 222;
            public const int UnableToCreateEmptyDataTable = 223;
            public const int ErrorWhileCopyingDataToDataTable = 224;
            public const int UnableToCopyDataTable = 225;
            public const int UnableToCreateSystemIndexColumn = 226;
            public const int ErrorFlushingDataFromMemoryToDatabase = 227;
            public const int DataLoadDataImportFailed = 228;
            public const int SalesforceDataImportFailed = 229;
            public const int UpdatingDataFailed = 230;
            public const int AppendingDataFailedBecauseSchemasDoNotMatch = 231;
            /// <summary>
            /// UnknownErrorMergingData (232) and UnknownErrorUpdatingColumnsFromDataMerge (233)
            /// count as unknown by name. OriginalDataCloneNotFound (234) does not.
            /// </summary>
            public const int UnknownErrorMergingData = 232;
            public const int UnknownErrorUpdatingColumnsFromDataMerge = 233;
            public const int OriginalDataCloneNotFound = 234;
            public const int ErrorWhileRenamingViews = 235;
            public const int ErrorReadingCsvFile = 236;
            public const int ErrorWhileRenamingTables = 237;
            public const int ErrorReadingExcelFile = 238;
            public const int NotEnoughAccountStorage = 239;
            public const int CouldNotGetColumnsMetaData = 240;
            public const int CouldNotUpdateColumnsMetaData = 241;
            public const int ErrorDroppingTemporaryTable = 242;
            public const int RequestToGetDropboxFileFailed = 243;
            public const int UnknownErrorGettingDropboxFile = 244;
            public const int CouldNotLoginFtpServer = 245;
            public const int UnknownErrorGettingFtpFile = 246;
            public const int CouldNotInitializeGoogleDriveService = 247;
            public const int CouldNotLogInGoogleDriveService = 248;
            public const int UnknownErrorGettingGoogleDriveFile = 249;
            public const int ErrorSavingGoogleDriveFile = 250;
            public const int UnableToDownloadHTTPFile = 251;
            public const int UnknownErrorGettingHttpFile = 252;
            public const int ErrorSavingOneDriveFile = 253;
            public const int UnableToConnectToOneDrive = 254;
            public const int UnableToCreateDataView = 255;
            public const int UnableToApplyTransformations = 256;
            public const int RollbackDataImportPreparationFailed = 257;
            public const int ErrorSavingBoxFile = 258;
            public const int FileTypeNotSupported = 259;
            public const int FileTypeComingSoon = 260;
            public const int RemoteAPIRateLimitExceeded = 262;
            public const int RemoteAPIAuthenticationFailure = 263;
            public const int FileDeletedFromRemoteStorage = 264;
            public const int FileGetTimeout = 265;
            public const int SheetNotFound = 266;
            public const int UnknownErrorGettingAmazonS3File = 267;
            public const int NoColumnsConsistentBetweenSourceAndDestination = 268;
            public const int LocalFileNotAccessible = 269;
            public const int UnknownErrorGettingDataFromZendesk = 270;
            public const int ForbiddenColumnType = 271;
            public const int WebServiceTimeout = 272;
            public const int DataSchemaNoLongerMatches = 273;

            /// <summary>
            /// 274-280 follow 273 without a gap. The blank lines do not mark any range that the
            /// code uses.
            /// </summary>
            public const int RequestToGetAzureStorageFileFailed = 274;
            public const int UnknownErrorGettingAzureStorageFile = 275;
            public const int UnknownErrorGettingDataFromGraphQL1 = 276;
            public const int GraphQL1ErrorInResponse = 277;
            public const int InvalidParameters = 278;
            public const int ErrorGettingSmartsheetItem = 279;
            public const int GoogleAdsCustomerNotSelected = 280;

            public const int UselessDataLoad = 281;
            public const int NoDeleteKeySet = 282;
            public const int UnknownErrorGettingData = 283;
            /// <summary>
            /// GetEnumNameByCode(284) returns "DataCloneNotFound", the same string it returns for
            /// 37.
            /// </summary>
            public const int DataCloneNotFound = 284;
            public const int DataConnectionNotFound = 285;
            public const int DataLoaderNotFound = 286;
            public const int DataLoaderNotEnabled = 287;
            public const int DataLoaderOutdated = 288;
            public const int DataLoaderNotConnected = 289;
            public const int InvalidServerForDirectConnect = 290;

            public const int UnknownErrorGettingMFiles2File = 291;
            /// <summary>
            /// After 291 the codes jump to 301, so 292-300 return null from the name lookup and
            /// count as unknown in both checks.
            /// </summary>
            public const int PurgeConditionColumnNotSet = 301;
            public const int PurgeConditionColumnNotFound = 302;
            public const int PurgeConditionComparatorNotSet = 303;
            public const int PurgeConditionFormulaNotSet = 304;

            /// <summary>
            /// ColumnAcceptOnlyJson (305) is the highest DataProcessor code. 306-398 have no
            /// constant before Export.InvalidFilter (399).
            /// </summary>
            public const int ColumnAcceptOnlyJson = 305;
        }

        /// <summary>
        /// DataScript codes use 16000-16013. DistributionEnvironments follows at 16500.
        /// </summary>
        public struct DataScript
        {
            /// <summary>
            /// None of the names from 16000 to 16013 contain "Unknown", so both unknown checks
            /// return false for them.
            /// </summary>
            public const int DataScriptNotFound = 16000;
            public const int DataScriptHistoryNotFound = 16001;
            public const int DataScriptRunNotFound = 16002;
            public const int UnableToCreateDatabaseUser = 16003;
            public const int UnableToCreateEmptyTable = 16004;
            public const int UnableToCopyTable = 16005;
            public const int UnableToGrantPermissionToUser = 16006;
            public const int UnableToDropDatabaseUser = 16007;
            public const int DataScriptRunFailed = 16008;
            public const int DataScriptRunAborted = 16009;
            public const int UnableToStartContainer = 16010;
            public const int UnableToCopyFile = 16011;
            public const int InputNotFound = 16012;
            public const int OutputNotFound = 16013;
        }

        public struct DataSnapshot
        {
            /// <summary>
            /// 510 follows the unassigned gap 502-509 after the DataDuplicator codes.
            /// </summary>
            public const int UnknownErrorInDataSnapshot = 510;
            public const int UnknownErrorInViewToCache = 511;
        }

        /// <summary>
        /// DataStream codes use 1000-1028, between Convert (1200) and the general codes.
        /// </summary>
        public struct DataStream
        {
            /// <summary>
            /// The codes whose names start with "Unknown", 1004, 1009-1012 and 1019, count as
            /// unknown. The rest of 1000-1028 return false.
            /// </summary>
            public const int NotEnabled = 1000;
            public const int UrlNotUnique = 1001;
            public const int DataCloneMissing = 1002;
            public const int SecurityTokenInvalid = 1003;
            public const int UnknownErrorDuringDataStreamUpload = 1004;
            public const int ConfiguredAsWebStream = 1005;
            public const int DataConnectionDoesNotExist = 1006;
            public const int InvalidDestinationParameters = 1007;
            public const int ConnectorNotAllowed = 1008;
            public const int UnknownErrorWhileExportingDataClone = 1009;
            public const int UnknownErrorWhileMovingFileFromFileStorage = 1010;
            public const int UnknownErrorWhileRenamingFileFromFileStorage = 1011;
            public const int UnknownErrorWhileWritingToFileStorage = 1012;
            public const int MissingWebStreamParameters = 1013;
            public const int UnableToCheckTableExists = 1014;
            public const int UnableToEmptyTable = 1015;
            public const int UnableToCreateTable = 1016;
            public const int UnableToInsertRows = 1017;
            public const int UnableToReadTableRows = 1018;
            public const int UnknownErrorWhileInsertingRows = 1019;
            public const int CannotDisableWhileRunning = 1020;
            public const int MoveDestinationAlreadyExist = 1021;
            public const int UnableToGetDatabaseSchemas = 1022;
            public const int RenameFileAlreadyExist = 1023;
            public const int PrimaryKeyNotDefined = 1024;
            public const int CurrentSchemaNoPrimaryKeys = 1025;
            public const int AmazonDynamoDBTooManyPrimaryKeys = 1026;
            public const int InvalidDestinationTableName = 1027;
            public const int InvalidAutoGeneratedColumnName = 1028;
        }

        /// <summary>
        /// DataTransform codes use 801-823, directly above the Formula range.
        /// </summary>
        public struct DataTransform
        {
            /// <summary>
            /// 800 has no constant but falls inside the 700-800 window, so IsUnknownError(800)
            /// returns false while DataHook.IsUnknownError(800) returns true. Codes from 801 up go
            /// through the name test.
            /// </summary>
            public const int AggregationInvalid = 801;
            public const int AggregationRequired = 802;
            public const int CircularReferenceDetected = 803;
            public const int ColumnRequired = 804;
            public const int ColumnNotFound = 805;
            public const int ColumnTypeDeprecated = 806;
            public const int ColumnTypeIncompatible = 807;
            public const int EmptyColumnName = 808;
            public const int EmptyValue = 809;
            /// <summary>
            /// FormulaError (810) lies outside the Formula window, so IsUnknownError reads its name
            /// and returns false.
            /// </summary>
            public const int FormulaError = 810;
            public const int GroupColumnRequired = 811;
            public const int MissingProperties = 812;
            public const int PivotColumnRequired = 813;
            public const int PivotRowsRequired = 814;
            public const int PivotValuesRequired = 815;
            public const int ReplaceRequired = 816;
            public const int SchemaModificationImpacts = 817;
            public const int SqlException = 818;
            public const int SqlInjection = 819;
            public const int TestColumnTypeDeprecated = 820;
            public const int ToUnPivotColumnsRequired = 821;
            public const int CacheObsolete = 822;
            /// <summary>
            /// 823 is the last DataTransform code. 824-899 have no constant.
            /// </summary>
            public const int ToManyTransformations = 823;
        }

        public struct DistributionEnvironments
        {
            public const int DistributionEnvironmentNotFound = 16500;
        }

        public struct Editor
        {
            /// <summary>
            /// Editor starts at 1301, leaving 1209-1300 unassigned after Convert.
            /// </summary>
            public const int FilterNotSet = 1301;
            public const int FilterValueNotSet = 1302;
            public const int SingleValueExpected = 1303;
            public const int RangeOfValuesExpected = 1304;
            public const int InvalidScript = 1305;
        }

        public struct EmailSpamRules
        {
            public const int EmailSpamRuleNotFound = 17500;
        }

        public struct Export
        {
            /// <summary>
            /// InvalidFilter is the only Export code, at 399, just below WorkerInternalTasks (400).
            /// </summary>
            public const int InvalidFilter = 399;
        }

        /// <summary>
        /// Files (900-903), Folders (930-933) and Menu (950-951) share the 900s.
        /// </summary>
        public struct Files
        {
            /// <summary>
            /// UnknownFileType (902) lies above 800, so IsUnknownError reads its name and returns
            /// true. A similar name at 742 in Formula returns false.
            /// </summary>
            public const int AccountHasNotEnoughStorage = 900;
            public const int FileIsTooBig = 901;
            public const int UnknownFileType = 902;
            public const int IncompatibleFileType = 903;
        }

        public struct Folders
        {
            public const int FolderNotEmpty = 930;
            public const int CanNotMoveTeamFolderIntoPersonal = 931;
            public const int InvalidFolderRoot = 932;
            public const int UnableToResolveFolderPath = 933;
        }

        /// <summary>
        /// Formula codes use 700-795, grouped by tens: arguments at 710, property names at 730,
        /// dates at 750, parameter types at 770, and cells at 790.
        /// </summary>
        public struct Formula
        {
            /// <summary>
            /// The value 700 is the lower bound of the Formula range.
            /// </summary>
            public const int UnknownFormula = 700;
            public const int SyntaxError = 701;
            public const int UnknownCultureCode = 702;
            /// <summary>
            /// 703 is unassigned. It falls inside 700-800, so IsUnknownError(703) returns false
            /// even though GetEnumNameByCode(703) returns null.
            /// </summary>
            public const int UnableToEvaluateCalculatedColumn = 704;
            public const int InvalidDashboardFormula = 705;
            public const int CompareNullValue = 706;
            public const int UnknownSessionParameter = 707;
            public const int InvalidSessionParameter = 708;

            /// <summary>
            /// 710-713 are followed by 720-721. 714-719 are unassigned.
            /// </summary>
            public const int ArgumentsMissing = 710;
            public const int ArgumentsTooMany = 711;
            public const int ArgumentsNotEnough = 712;
            public const int ArgumentInvalid = 713;

            public const int CalculatedColumnInjection = 720;
            public const int DataFilterError = 721;

            /// <summary>
            /// The 700-800 window in IsUnknownError is hard-coded rather than read from these
            /// constants. A new Formula code placed above 800 would be judged by its name, so an
            /// "Unknown..." name there would report true.
            /// </summary>
            public const int UnknownUserProperty = 730;
            public const int UnknownAccountProperty = 731;
            public const int UnknownDashboardProperty = 732;
            public const int UnknownWidgetName = 733;
            public const int UnknownFilterName = 734;
            public const int UnknownDashboardFilterName = 735;
            public const int UnknownFormulaName = 736;
            public const int UnknownParameterName = 737;
            public const int ParametersUseDeny = 738;
            public const int UnknownBinderProperty = 739;
            public const int BadFilterSyntax = 740;
            public const int UnknownAggregate = 741;
            public const int UnknownColumnName = 742;
            public const int UnknownDataCloneName = 743;

            public const int InvalidDatePartParameters = 750;
            public const int UnknownDataInfoProperty = 751;
            public const int UnknownDateInterval = 752;
            public const int UnknownTimeInterval = 753;
            public const int BadTimeFormat = 754;
            public const int UnknownTimezone = 755;
            public const int InvalidDateParameters = 756;
            public const int UnknownCalendarWeekRule = 757;
            public const int UnknownDayOfWeek = 758;
            public const int UnknownPeriod = 759;
            public const int UnknownFirstWeekDay = 760;

            /// <summary>
            /// 762-769 are unassigned between the date group and these parameter-type codes.
            /// </summary>
            public const int WrongParameterTypeString = 770;
            public const int WrongParameterTypeDateTime = 771;
            public const int WrongParameterTypeNumeric = 772;
            public const int WrongParameterTypeBoolean = 773;
            public const int WrongParameterTypeArray = 774;
            public const int WrongParameterTypeArrayOfNumber = 775;
            public const int WrongParameterTypeEmptyArray = 776;

            public const int DivideByZero = 780;

            /// <summary>
            /// ArrayIndexOutOfBounds starts the 790 group after 781-789, which are unassigned.
            /// </summary>
            public const int ArrayIndexOutOfBounds = 790;
            public const int InvalidCellReference = 791;
            /// <summary>
            /// CircularReference differs in name from DataTransform.CircularReferenceDetected (803)
            /// and DataFlow.CircularReferencesNotAllowed (2643).
            /// </summary>
            public const int CircularReference = 792;
            public const int InvalidCellFormula = 793;
            public const int DependantsCellInError = 794;
            /// <summary>
            /// The value 795 is the highest Formula code.
            /// </summary>
            public const int FormulaExecutionForbiddenInContext = 795;
        }

        public struct LiveLink
        {
            /// <summary>
            /// InvalidPassword (1402) is a separate code from API.User.InvalidUserPassword (3470),
            /// with its own resource key, ErrorCode1402.
            /// </summary>
            public const int InvalidUrl = 1400;
            public const int UrlAlreadyUsed = 1401;
            public const int InvalidPassword = 1402;
        }

        public struct Menu
        {
            public const int InvalidItem = 950;
            public const int AgreementNeeded = 951;
        }

        /// <summary>
        /// MergeDesigner repeats many DataFlow names under its own values (17000-17014), so a name
        /// alone does not identify the struct.
        /// </summary>
        public struct MergeDesigner
        {
            /// <summary>
            /// Values run from 17000 to 17014 with no gaps. SourceColumnNotFound (17014) is close
            /// to, but not the same as, DataFlow.SourceNodeColumnNotFound (2208).
            /// </summary>
            public const int RequiresMoreSources = 17000;
            public const int NoColumnSelected = 17001;
            public const int MissingJoinCondition = 17002;
            public const int TargetCannotBeSource = 17003;
            public const int ConnectionIsBroken = 17004;
            public const int CircularReferencesNotAllowed = 17005;
            public const int OnlyOneTableCanBeTheMain = 17006;
            public const int TableAliasMustBeUnique = 17007;
            public const int InputTableNotFound = 17008;
            public const int InputTargetMustBeATable = 17009;
            public const int InputColumnNotFound = 17010;
            public const int JoinConditionSourceNotSet = 17011;
            public const int JoinConditionColumnNotSet = 17012;
            public const int SourceNotFound = 17013;
            public const int SourceColumnNotFound = 17014;
        }

        public struct ObjectPackage
        {
            /// <summary>
            /// UnknownObjectPackageError (8000) counts as unknown by name. 8001-8003 do not.
            /// </summary>
            public const int UnknownObjectPackageError = 8000;
            public const int VersionsMismatch = 8001;
            public const int ObjectAlreadyExists = 8002;
            public const int MissingObjectReference = 8003;
        }

        public struct PowerBIConnector
        {
            /// <summary>
            /// 18000 and 18004-18050 are unassigned around this block.
            /// </summary>
            public const int ConnectorTokenIsInvalid = 18001;
            public const int AccountNotFound = 18002;
            public const int MissingPermission = 18003;
        }

        public struct Project
        {
            /// <summary>
            /// 1403-1450 are unassigned between LiveLink and this block.
            /// </summary>
            public const int AlreadyStarted = 1451;
            public const int AlreadyEnded = 1452;
            public const int NeedAtLeastOneTask = 1453;
            public const int InternalUserNotPartOfProjectTeam = 1454;
        }

        public struct Schedule
        {
            /// <summary>
            /// Schedule codes 1100-1103 sit between DataStream (1000-1028) and Convert (1200-1208).
            /// </summary>
            public const int AlreadyRunning = 1100;
            public const int ScheduleDayNotProvided = 1101;
            public const int ScheduleTimeNotProvided = 1102;
            public const int ScheduleNotEnabled = 1103;
        }

        /// <summary>
        /// Script codes use 9000-9104.
        /// </summary>
        public struct Script
        {
            /// <summary>
            /// SyntaxError repeats Formula.SyntaxError (701), so GetEnumNameByCode returns
            /// "SyntaxError" for both 701 and 9000.
            /// </summary>
            public const int SyntaxError = 9000;
            /// <summary>
            /// This is a different value from the top-level UnknownError (1). Only the top-level 1
            /// gets the fixed check in IsUnknownError. 9001 counts as unknown in both checks only
            /// through its name.
            /// </summary>
            public const int UnknownError = 9001;
            /// <summary>
            /// ReturnNaN and ReturnUndefined (9002-9003) are known errors. UnknownArgument (9005)
            /// and the report codes 9101, 9102 and 9104 count as unknown by name.
            /// CantReferenceMyself (9103) does not.
            /// </summary>
            public const int ReturnNaN = 9002;
            public const int ReturnUndefined = 9003;
            public const int RecIdRequired = 9004;
            public const int UnknownArgument = 9005;

            /// <summary>
            /// 9006-9100 are unassigned between the argument codes and the report-item codes.
            /// </summary>
            public const int UnknownReportItem = 9101;
            public const int UnknownReportColumn = 9102;
            public const int CantReferenceMyself = 9103;
            public const int UnknownSectionName = 9104;
        }

        public struct SupportTicket
        {
            public const int SupportTicketMustBeAssignedBeforeModifications = 8500;
            public const int InternalUserIsNotPartOfSupport = 8501;
        }

        /// <summary>
        /// User codes use 4500-4513. API.User.AlreadyUsedPassword (3471) and
        /// User.AlreadyUsedPassword (4501) share a name.
        /// </summary>
        public struct User
        {
            /// <summary>
            /// UnknownRecoveryKey (4500) contains "Unknown", so IsUnknownError(4500) returns true.
            /// The check sees only the name.
            /// </summary>
            public const int UnknownRecoveryKey = 4500;
            public const int AlreadyUsedPassword = 4501;
            public const int PasswordsDontMatch = 4502;
            public const int IncorrectPassword = 4503;
            /// <summary>
            /// IncorrectPassword (4503) and WrongPassword (4504) are separate codes, each with its
            /// own resource key, ErrorCode4503 and ErrorCode4504.
            /// </summary>
            public const int WrongPassword = 4504;
            public const int TwoFactorAuthCodeNeeded = 4505;
            public const int TwoFactorAuthCodeInvalid = 4506;
            public const int IsPunished = 4507;
            public const int RecoveryCodeInvalid = 4508;
            public const int AlreadyActivated = 4509;
            public const int ErrorCreatingPasskey = 4510;
            public const int InvalidPasskey = 4511;
            public const int PasskeyNeedsPasswordAuth = 4512;
            public const int PasskeyNotFound = 4513;
        }

        /// <summary>
        /// UserData codes use 5000-5600, grouped by hundreds: 5100 for tables, 5200 for views, 5300
        /// for columns and 5600 for rows.
        /// </summary>
        public struct UserData
        {
            /// <summary>
            /// UnknownUserDataError (5000) is the only name in this block containing "Unknown".
            /// 5001-5099 are unassigned.
            /// </summary>
            public const int UnknownUserDataError = 5000;

            public const int TableNotFound = 5100;
            public const int TableAlreadyExists = 5101;
            public const int UnableToCreateTable = 5102;
            public const int UnableToRenameTable = 5103;
            public const int UnableToDropTable = 5104;
            public const int ViewNotFound = 5200;
            public const int ViewAlreadyExists = 5201;
            public const int UnableToCreateView = 5202;
            public const int UnableToRenameView = 5203;
            public const int UnableToDropView = 5204;
            public const int EmptyColumnName = 5300;
            public const int ColumnNameTooLong = 5301;
            public const int DuplicatedColumnName = 5302;
            /// <summary>
            /// 5400-5401 and 5528-5529 fall outside the hundreds grouping. 5402-5527 are
            /// unassigned.
            /// </summary>
            public const int ValuesAreNotUnique = 5400;
            public const int SqlStatementForbidden = 5401;

            public const int MaximumNumberOfRowsReached = 5528;
            public const int ViewTooComplex = 5529;

            public const int RowNotFound = 5600;
        }

        /// <summary>
        /// WorkerInternalTasks codes use 400-488. 417-421, 428 and 455 are unassigned.
        /// </summary>
        public struct WorkerInternalTasks
        {
            /// <summary>
            /// Names containing "Unknown", at 407, 416, 444, 464-466 and 469, count as unknown.
            /// "Error..." names such as 400 are known errors in IsUnknownError.
            /// </summary>
            public const int ErrorArchivingLogs = 400;
            public const int ErrorArchivingTasks = 401;
            public const int ErrorCleaningHubs = 402;
            public const int ErrorCleaningSessions = 403;
            public const int ErrorClosingSupportTickets = 404;
            public const int ErrorDeletingDataClones = 405;
            public const int ErrorDeletingFiles = 406;
            public const int UnknownErrorJanitor = 407;
            public const int ErrorUpdatingCRM = 408;
            public const int ErrorWritingAdministrationStatusEmail = 409;
            public const int ErrorWritingUserStatusEmail = 410;
            public const int ErrorRetrievingNewsForStatusEmail = 411;
            public const int ErrorSendingUserStatusEmail = 412;
            public const int ErrorWritingEmailForInactiveUser = 413;
            public const int ErrorWritingEmailForNeverLoggedInUser = 414;
            public const int ErrorReadingEmailQueue = 415;
            public const int UnknownErrorSendingEmail = 416;
            public const int ErrorSendingNewsNotifications = 422;
            public const int ErrorPublishingDashboard = 423;
            public const int ErrorTakingSnapshot = 424;
            public const int ErrorCheckingCreditCards = 425;
            public const int ErrorExpiryingTrials = 426;
            public const int ErrorGeneratingInvoices = 427;
            public const int ErrorDeletingNonActivatedAccounts = 429;
            public const int AccountNotFound = 430;
            public const int ErrorDeletingAccount = 431;
            public const int ErrorCleaningLogs = 432;
            public const int ErrorCleaningEmails = 433;
            public const int ErrorCleaningRecoverPasswordKeys = 434;
            public const int ErrorProcessingInvoicePayment = 435;
            public const int ErrorExporting = 436;
            public const int ErrorCleaningExports = 437;
            public const int ErrorImporting = 438;
            public const int ErrorCleaningSupportTicketAttachments = 439;
            public const int ErrorCheckingAlertsToTrigger = 440;
            public const int ErrorTriggeringAlert = 441;
            public const int ErrorCleaningTablesAndViews = 442;
            public const int ErrorCleaningLoginAttempts = 443;
            public const int UnknownErrorDuringEnterpriseTask = 444;
            public const int UnableToCreateTablesDuringEnterpriseSetup = 445;
            public const int UnableToCreateViewsDuringEnterpriseSetup = 446;
            public const int DataTableArchivalNotEnabled = 447;
            public const int DataTableArchivalError = 448;
            public const int ErrorCIAAgent = 449;
            public const int ErrorDeletingDashboards = 450;
            public const int ErrorDeletingDashboardsSnapshots = 451;
            public const int ErrorCheckingLimitsUsage = 452;
            public const int ErrorCheckingDataStorageStorageUsage = 453;
            public const int ErrorCheckingExpiringSSLCertificates = 454;
            public const int ErrorBackingUpUserFiles = 456;
            public const int ErrorPublishingBinder = 457;
            public const int ErrorMigratingAccount = 458;
            public const int ErrorDuplicatingDashboard = 459;
            public const int ErrorUpdatingAccountGeoCode = 460;
            public const int ErrorWhileResettingUserDataFunctions = 461;
            public const int UserNotFound = 462;
            public const int UserNotEligible = 463;
            public const int UnknownErrorDuringSynchronizerTask = 464;
            /// <summary>
            /// This is a different value from the top-level UnknownError (1). It counts as unknown
            /// only where a check matches on the name.
            /// </summary>
            public const int UnknownError = 465;
            public const int UnknownErrorDuringIPLocationLoadingTask = 466;
            public const int ErrorPublishingDataClone = 467;
            public const int ErrorDeletingNonActivatedUsers = 468;
            public const int UnknownErrorDuringNotificationTask = 469;
            public const int NoValidRecipient = 470;
            /// <summary>
            /// 471 appears twice in this struct. GetMessage gives one message for both names,
            /// because the key ErrorCode0471 depends only on the value.
            /// </summary>
            public const int UnknownErrorDuringDataConnectionRefresh = 471;
            public const int UnknownErrorDuringRemoteFileImport = 472;
            public const int ErrorDuringAccountCreationFromAdminAPI = 473;
            public const int ErrorUpdatingWorkerTaskWithNewAccountRecId = 474;
            public const int ErrorUpdatingAccountSubscription = 475;
            public const int ErrorActivatingAccountOwner = 476;
            public const int ErrorUpdatingAccountSSOSettings = 477;
            public const int ErrorUpdatingAccountRegionDatabase = 478;
            /// <summary>
            /// 479 and 480 count as unknown by name, 481-486 do not, and 487 does again.
            /// </summary>
            public const int UnknownErrorDuringDatabaseCreationFromAdminAPI = 479;
            public const int UnknownErrorDuringAccountCreationProcessFromAdminAPI = 480;
            public const int ErrorWhileRetrivingPreviousWorkerTask = 481;
            public const int ErrorWhileUpdatingAccountLockStatus = 482;
            public const int ErrorCreatingUserDataLogin = 483;
            public const int ErrorDeletingDataStreams = 484;
            public const int ErrorDeletingDataScripts = 485;
            public const int ErrorDeletingDataHooks = 486;
            public const int UnknownErrorSendingSMS = 487;
            /// <summary>
            /// ErrorUpdatingExternalAccounting (488) is the highest value here. 489-499 have no
            /// constant before DataDuplicator (500).
            /// </summary>
            public const int ErrorUpdatingExternalAccounting = 488;
            /// <summary>
            /// This value repeats UnknownErrorDuringDataConnectionRefresh. The reverse lookup drops
            /// the later entry, so 471 maps to UnknownErrorDuringDataConnectionRefresh.
            /// </summary>
            public const int UnknownErrorDuringDataConnectionRevokation = 471;

        }
    }
}
