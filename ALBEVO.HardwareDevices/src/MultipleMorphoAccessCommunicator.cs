/*
 * Sends one encoded command to every device in a shared target list at once and reports a separate
 * outcome for each device through completion events. Each XxxAsync method fills a request object,
 * serializes it once with BuildRequest, and passes those bytes together with m_targets to a new
 * MultipleTargetsRequest. It then subscribes to ExecuteCompleted and starts execution. When
 * ExecuteCompleted fires, the handler turns the RequestReply list into typed results, one per
 * reply, decoding each reply with the same request object's BuildResponse. Transport and decoding
 * exceptions are stored on the individual results instead of being thrown. Commands whose replies
 * carry no data share ProcessCommandReplies and CommandCompletedEventArgs, while the others have
 * their own processing method and event-args type.
 */
using System;
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Holds no per-command state. Each call builds its own request and MultipleTargetsRequest, so
    /// several commands can be started from one instance, and each reports through its own event
    /// together with the userState it was given.
    /// </summary>
    public class MultipleMorphoAccessCommunicator
    {
        /// <summary>
        /// The one list instance given to every MultipleTargetsRequest this object creates. Whether
        /// editing it while a command is running affects that command depends on
        /// MultipleTargetsRequest.
        /// </summary>
        private List<DeviceAddress> m_targets;

        /// <summary>
        /// Starts with an empty target list. Commands started before any device is added receive
        /// whatever MultipleTargetsRequest reports for an empty list.
        /// </summary>
        public MultipleMorphoAccessCommunicator()
        {
            m_targets = new List<DeviceAddress>();
        }

        /// <summary>
        /// Returns the live list rather than a copy, so callers add and remove devices through it.
        /// There is no setter, so the list instance itself never changes for the life of this
        /// object.
        /// </summary>
        public List<DeviceAddress> Targets
        {
            get { return m_targets; }
        }

        #region Ping
        /// <summary>
        /// Sends a request that has no parameters and reports through PingCompleted. Success for a
        /// device means its reply got through BuildResponse without throwing.
        /// </summary>
        public void PingAsync(object userState)
        {
            PingRequest req = new PingRequest();
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            // The anonymous handler captures req, mtr and userState. That is how the reply
            // decoding reuses the exact request that produced the bytes, and how the caller's
            // token reaches the event.
            mtr.ExecuteCompleted += delegate
            {
                // The subscriber check runs at completion time, not when PingAsync is called. If
                // nobody is subscribed by then, the replies are neither decoded nor reported.
                if (PingCompleted != null)
                {
                    // mtr.Replies is read only inside the completion handler, after
                    // MultipleTargetsRequest signals that it has finished collecting replies.
                    CommandResult[] results = ProcessCommandReplies(req, mtr.Replies);
                    CommandCompletedEventArgs args = new CommandCompletedEventArgs(results, userState);
                    PingCompleted(this, args);
                }
            };
            // The handler is attached before execution starts, so it is already in place however
            // quickly the request completes.
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised once per PingAsync call. Each CommandResult has a null Exception only if its
        /// device replied and the reply decoded without error.
        /// </summary>
        public event EventHandler<CommandCompletedEventArgs> PingCompleted;
        #endregion

        #region SetConfiguration
        /// <summary>
        /// The configuration is assigned before BuildRequest because the bytes are produced once,
        /// at call time, and the same bytes go to every target.
        /// </summary>
        public void SetConfigurationAsync(MorphoAccessConfiguration config, object userState)
        {
            SetConfigurationRequest req = new SetConfigurationRequest();
            req.Configuration = config;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            // Same pattern as the Ping handler. Only the event raised differs. The result type
            // stays CommandResult because this reply carries no data for the caller.
            mtr.ExecuteCompleted += delegate(object sender, EventArgs e)
            {
                if (SetConfigurationCompleted != null)
                {
                    CommandResult[] results = ProcessCommandReplies(req, mtr.Replies);
                    CommandCompletedEventArgs args = new CommandCompletedEventArgs(results, userState);
                    SetConfigurationCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        public event EventHandler<CommandCompletedEventArgs> SetConfigurationCompleted;
        #endregion

        #region GetConfiguration
        /// <summary>
        /// Asks every target for its configuration. Each device's answer comes back in its own
        /// GetConfigurationResult.
        /// </summary>
        public void GetConfigurationAsync(object userState)
        {
            GetConfigurationRequest req = new GetConfigurationRequest();
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate(object sender, EventArgs e)
            {
                if (GetConfigurationCompleted != null)
                {
                    // Uses the dedicated processor rather than ProcessCommandReplies because the
                    // decoded response carries a Configuration that must be copied onto each
                    // result.
                    GetConfigurationResult[] results = ProcessGetConfigurationReplies(req, mtr.Replies);
                    GetConfigurationCompletedEventArgs args = new GetConfigurationCompletedEventArgs(results, userState);
                    GetConfigurationCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one GetConfigurationResult per reply. Configuration is set only on results
        /// whose Exception is null.
        /// </summary>
        public event EventHandler<GetConfigurationCompletedEventArgs> GetConfigurationCompleted;

        /// <summary>
        /// Keeps the order and count of the reply list. For example, with three replies where the
        /// first failed in transport, the second cannot be decoded and the third is fine, it
        /// returns three results: the first holds the transport exception, the second holds the
        /// decoding exception with no Configuration, and the third holds the decoded Configuration.
        /// </summary>
        GetConfigurationResult[] ProcessGetConfigurationReplies(GetConfigurationRequest req, List<RequestReply> list)
        {
            List<GetConfigurationResult> allResults = new List<GetConfigurationResult>();
            foreach (RequestReply rep in list)
            {
                // The result takes the reply's address and transport exception first, so a device
                // that never answered is still represented.
                GetConfigurationResult result = new GetConfigurationResult(rep.DeviceAddress, rep.Exception);
                // The result is added before decoding, so a reply that throws while decoding still
                // produces an entry rather than disappearing.
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // The cast assumes BuildResponse returns a GetConfigurationResponse for
                        // this request. If it does not, the InvalidCastException is caught below
                        // like any other decoding failure.
                        GetConfigurationResponse r = (GetConfigurationResponse)req.BuildResponse(rep.Reply);
                        result.Configuration = r.Configuration;
                    }
                    catch (Exception e)
                    {
                        // Any decoding failure is stored on this device's result instead of being
                        // thrown, so one bad reply cannot stop the remaining replies from being
                        // processed.
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }
        #endregion

        #region ReadFromKeyboard
        /// <summary>
        /// Sends the same timeout and prompt to every target. The text each device returns is
        /// reported per device.
        /// </summary>
        public void ReadFromKeyboardAsync(int timeout, string prompt, object userState)
        {
            ReadFromKeyboardRequest req = new ReadFromKeyboardRequest();
            req.Timeout = timeout;
            req.Prompt = prompt;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate
            {
                if (ReadFromKeyboardCompleted != null)
                {
                    // Decoding of InputContent happens here, inside the completion handler, only
                    // when someone is subscribed.
                    ReadFromKeyboardResult[] results = ProcessReadFromKeyboardReplies(req, mtr.Replies);
                    ReadFromKeyboardCompletedEventArgs args = new ReadFromKeyboardCompletedEventArgs(results, userState);
                    ReadFromKeyboardCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one ReadFromKeyboardResult per reply. InputContent is filled only for
        /// devices without an Exception.
        /// </summary>
        public event EventHandler<ReadFromKeyboardCompletedEventArgs> ReadFromKeyboardCompleted;

        /// <summary>
        /// Same per-reply pattern as ProcessGetConfigurationReplies. Here the decoded field copied
        /// onto the result is InputContent.
        /// </summary>
        ReadFromKeyboardResult[] ProcessReadFromKeyboardReplies(ReadFromKeyboardRequest req, List<RequestReply> list)
        {
            List<ReadFromKeyboardResult> allResults = new List<ReadFromKeyboardResult>();
            foreach (RequestReply rep in list)
            {
                ReadFromKeyboardResult result = new ReadFromKeyboardResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // A reply of the wrong response type raises InvalidCastException, which is
                        // caught and stored like any other decoding error.
                        ReadFromKeyboardResponse r = (ReadFromKeyboardResponse)req.BuildResponse(rep.Reply);
                        result.InputContent = r.InputContent;
                    }
                    catch (Exception e)
                    {
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }
        #endregion

        #region Enroll
        /// <summary>
        /// All six parameters are copied onto one EnrollRequest before serializing, so every target
        /// receives identical enrollment settings, including the same userID and userDataFields.
        /// </summary>
        public void EnrollAsync(int databaseID, int numberOfFingers, int timeout, string userID, bool saveRecord, string[] userDataFields, object userState)
        {
            EnrollRequest req = new EnrollRequest();
            req.DatabaseID = databaseID;
            req.NumberOfFingers = numberOfFingers;
            req.Timeout = timeout;
            req.UserID = userID;
            req.SaveRecord = saveRecord;
            req.UserDataFields = userDataFields;
            // Serialization happens here, before any device is contacted. An exception from
            // BuildRequest is thrown by EnrollAsync itself and never reaches EnrollCompleted.
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate
            {
                if (EnrollCompleted != null)
                {
                    EnrollResult[] results = ProcessEnrollReplies(req, mtr.Replies);
                    EnrollCompletedEventArgs args = new EnrollCompletedEventArgs(results, userState);
                    EnrollCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one EnrollResult per reply. BiometricData1 and BiometricData2 are set only
        /// where decoding succeeded.
        /// </summary>
        public event EventHandler<EnrollCompletedEventArgs> EnrollCompleted;

        /// <summary>
        /// Same per-reply pattern as the other processors. Both biometric values are copied from
        /// the same decoded response.
        /// </summary>
        EnrollResult[] ProcessEnrollReplies(EnrollRequest req, List<RequestReply> list)
        {
            List<EnrollResult> allResults = new List<EnrollResult>();
            foreach (RequestReply rep in list)
            {
                EnrollResult result = new EnrollResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // If decoding throws, neither biometric field is assigned. If the decode
                        // succeeds, the two assignments below cannot throw from the cast, so a
                        // result never ends up with only one of the two values set because of a
                        // decode failure.
                        EnrollResponse r = (EnrollResponse)req.BuildResponse(rep.Reply);
                        result.BiometricData1 = r.BiometricData1;
                        result.BiometricData2 = r.BiometricData2;
                    }
                    catch (Exception e)
                    {
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }

        #endregion

        #region CreateDatabase
        /// <summary>
        /// Sends identical database layout parameters to every target. Whether each device
        /// succeeded is reported through CreateDatabaseCompleted.
        /// </summary>
        public void CreateDatabaseAsync(int databaseID, int personNumber, int numberOfFingersPerPerson, DatabaseField[] fields, object userState)
        {
            CreateDatabaseRequest req = new CreateDatabaseRequest();
            req.DatabaseID = databaseID;
            req.PersonNumber = personNumber;
            req.NumberOfFingersPerPerson = numberOfFingersPerPerson;
            req.Fields = fields;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate(object sender, EventArgs e)
            {
                if (CreateDatabaseCompleted != null)
                {
                    // This reply carries no data to copy, so it goes through the shared
                    // ProcessCommandReplies, which only checks that each reply decodes.
                    CommandResult[] results = ProcessCommandReplies(req, mtr.Replies);
                    CommandCompletedEventArgs args = new CommandCompletedEventArgs(results, userState);
                    CreateDatabaseCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }

        /// <summary>
        /// Raised with one CommandResult per reply, in reply order.
        /// </summary>
        public event EventHandler<CommandCompletedEventArgs> CreateDatabaseCompleted;
        #endregion

        #region EraseAllDatabases
        /// <summary>
        /// Takes no parameters apart from userState. Per-device outcomes arrive through
        /// EraseAllDatabasesCompleted.
        /// </summary>
        public void EraseAllDatabasesAsync(object userState)
        {
            EraseAllDatabasesRequest req = new EraseAllDatabasesRequest();
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate(object sender, EventArgs e)
            {
                if (EraseAllDatabasesCompleted != null)
                {
                    // Success for a device means only that its reply got through BuildResponse
                    // without an exception.
                    CommandResult[] results = ProcessCommandReplies(req, mtr.Replies);
                    CommandCompletedEventArgs args = new CommandCompletedEventArgs(results, userState);
                    EraseAllDatabasesCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one CommandResult per reply.
        /// </summary>
        public event EventHandler<CommandCompletedEventArgs> EraseAllDatabasesCompleted;
        #endregion

        #region EraseAllRecords
        /// <summary>
        /// Sends the same databaseID to every target. The outcome is reported per device.
        /// </summary>
        public void EraseAllRecordsAsync(int databaseID, object userState)
        {
            EraseAllRecordsRequest req = new EraseAllRecordsRequest();
            req.DatabaseID = databaseID;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate(object sender, EventArgs e)
            {
                if (EraseAllRecordsCompleted != null)
                {
                    // Processed by the shared ProcessCommandReplies because no data from this
                    // reply is passed on.
                    CommandResult[] results = ProcessCommandReplies(req, mtr.Replies);
                    CommandCompletedEventArgs args = new CommandCompletedEventArgs(results, userState);
                    EraseAllRecordsCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one CommandResult per reply.
        /// </summary>
        public event EventHandler<CommandCompletedEventArgs> EraseAllRecordsCompleted;
        #endregion

        #region AddDatabaseRecord
        /// <summary>
        /// Both template arrays and the user fields are serialized once and sent unchanged to every
        /// target.
        /// </summary>
        public void AddDatabaseRecordAsync(int databaseID, byte[] template1, byte[] template2, string userID, string[] userDataFields, object userState)
        {
            AddDatabaseRecordRequest req = new AddDatabaseRecordRequest();
            req.DatabaseID = databaseID;
            req.Template1 = template1;
            req.Template2 = template2;
            req.UserID = userID;
            req.UserDataFields = userDataFields;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate
            {
                if (AddDatabaseRecordCompleted != null)
                {
                    // Each device reports its own UserDatabaseIndex, so the shared command
                    // processor cannot be used here.
                    AddDatabaseRecordResult[] results = ProcessAddDatabaseRecordReplies(req, mtr.Replies);
                    AddDatabaseRecordCompletedEventArgs args = new AddDatabaseRecordCompletedEventArgs(results, userState);
                    AddDatabaseRecordCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one AddDatabaseRecordResult per reply. UserDatabaseIndex is meaningful only
        /// where Exception is null.
        /// </summary>
        public event EventHandler<AddDatabaseRecordCompletedEventArgs> AddDatabaseRecordCompleted;

        /// <summary>
        /// Same per-reply pattern as the other processors. The only copied field is
        /// UserDatabaseIndex.
        /// </summary>
        AddDatabaseRecordResult[] ProcessAddDatabaseRecordReplies(AddDatabaseRecordRequest req, List<RequestReply> list)
        {
            List<AddDatabaseRecordResult> allResults = new List<AddDatabaseRecordResult>();
            foreach (RequestReply rep in list)
            {
                AddDatabaseRecordResult result = new AddDatabaseRecordResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // A decode or cast failure leaves UserDatabaseIndex at whatever the result
                        // constructor set, and stores the exception.
                        AddDatabaseRecordResponse r = (AddDatabaseRecordResponse)req.BuildResponse(rep.Reply);
                        result.UserDatabaseIndex = r.UserDatabaseIndex;
                    }
                    catch (Exception e)
                    {
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }

        #endregion

        #region RemoveDatabaseRecord
        /// <summary>
        /// Both userID and userDBIndex are always copied into the request, whatever the value of
        /// useUserID. The flag is sent alongside them, and the serialization decides which
        /// identifier is used.
        /// </summary>
        public void RemoveDatabaseRecordAsync(int databaseID, bool useUserID, string userID, int userDBIndex, object userState)
        {
            RemoveDatabaseRecordRequest req = new RemoveDatabaseRecordRequest();
            req.DatabaseID = databaseID;
            req.UseUserID = useUserID;
            req.UserID = userID;
            req.UserDatabaseIndex = userDBIndex;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate
            {
                if (RemoveDatabaseRecordCompleted != null)
                {
                    // Processed by the shared ProcessCommandReplies because the reply carries no
                    // data that is passed on.
                    CommandResult[] results = ProcessCommandReplies(req, mtr.Replies);
                    CommandCompletedEventArgs args = new CommandCompletedEventArgs(results, userState);
                    RemoveDatabaseRecordCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one CommandResult per reply.
        /// </summary>
        public event EventHandler<CommandCompletedEventArgs> RemoveDatabaseRecordCompleted;
        #endregion

        #region FindUserBase
        /// <summary>
        /// Sends the same search (database, start offset, field index and text) to every target.
        /// Each device reports its own RecordIndex.
        /// </summary>
        public void FindUserBaseAsync(int databaseID, int startRecordOffset, int fieldIndex, string dataToFind, object userState)
        {
            FindUserBaseRequest req = new FindUserBaseRequest();
            req.DatabaseID = databaseID;
            req.StartRecordOffset = startRecordOffset;
            req.FieldIndex = fieldIndex;
            req.DataToFind = dataToFind;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate
            {
                if (FindUserBaseCompleted != null)
                {
                    // Uses the dedicated processor so that RecordIndex is copied from each decoded
                    // reply.
                    FindUserBaseResult[] results = ProcessFindUserBaseReplies(req, mtr.Replies);
                    FindUserBaseCompletedEventArgs args = new FindUserBaseCompletedEventArgs(results, userState);
                    FindUserBaseCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one FindUserBaseResult per reply. RecordIndex is set only where decoding
        /// succeeded.
        /// </summary>
        public event EventHandler<FindUserBaseCompletedEventArgs> FindUserBaseCompleted;

        /// <summary>
        /// Same per-reply pattern as the other processors. The only copied field is RecordIndex.
        /// </summary>
        FindUserBaseResult[] ProcessFindUserBaseReplies(FindUserBaseRequest req, List<RequestReply> list)
        {
            List<FindUserBaseResult> allResults = new List<FindUserBaseResult>();
            foreach (RequestReply rep in list)
            {
                FindUserBaseResult result = new FindUserBaseResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // An exception thrown while decoding leaves RecordIndex unassigned and is
                        // stored on the result.
                        FindUserBaseResponse r = (FindUserBaseResponse)req.BuildResponse(rep.Reply);
                        result.RecordIndex = r.RecordIndex;
                    }
                    catch (Exception e)
                    {
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }

        #endregion

        #region Identify
        /// <summary>
        /// Sends the same timeout and matchingThreshold to every target. Each device reports the
        /// user it matched, if any.
        /// </summary>
        public void IdentifyAsync(int databaseID, int timeout, int matchingThreshold, object userState)
        {
            IdentifyRequest req = new IdentifyRequest();
            req.DatabaseID = databaseID;
            req.Timeout = timeout;
            req.MatchingThreshold = matchingThreshold;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate
            {
                if (IdentifyCompleted != null)
                {
                    // Uses the dedicated processor so that both UserDatabaseIndex and UserID are
                    // copied from each reply.
                    IdentifyResult[] results = ProcessIdentifyReplies(req, mtr.Replies);
                    IdentifyCompletedEventArgs args = new IdentifyCompletedEventArgs(results, userState);
                    IdentifyCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one IdentifyResult per reply. The identity fields are set only on results
        /// without an Exception.
        /// </summary>
        public event EventHandler<IdentifyCompletedEventArgs> IdentifyCompleted;

        /// <summary>
        /// Same per-reply pattern as the other processors. Both identity fields come from one
        /// decoded response.
        /// </summary>
        IdentifyResult[] ProcessIdentifyReplies(IdentifyRequest req, List<RequestReply> list)
        {
            List<IdentifyResult> allResults = new List<IdentifyResult>();
            foreach (RequestReply rep in list)
            {
                IdentifyResult result = new IdentifyResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // If decoding throws, neither UserDatabaseIndex nor UserID is assigned.
                        IdentifyResponse r = (IdentifyResponse)req.BuildResponse(rep.Reply);
                        result.UserDatabaseIndex = r.UserDatabaseIndex;
                        result.UserID = r.UserID;
                    }
                    catch (Exception e)
                    {
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }
        #endregion

        #region GetVersion
        /// <summary>
        /// Takes no parameters apart from userState. Each target's reported Version comes back in
        /// its own result.
        /// </summary>
        public void GetVersionAsync(object userState)
        {
            GetVersionRequest req = new GetVersionRequest();
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate(object sender, EventArgs e)
            {
                if (GetVersionCompleted != null)
                {
                    // Uses the dedicated processor so that Version is copied from each decoded
                    // reply.
                    GetVersionResult[] results = ProcessGetVersionReplies(req, mtr.Replies);
                    GetVersionCompletedEventArgs args = new GetVersionCompletedEventArgs(results, userState);
                    GetVersionCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one GetVersionResult per reply. Version is set only where decoding
        /// succeeded.
        /// </summary>
        public event EventHandler<GetVersionCompletedEventArgs> GetVersionCompleted;

        /// <summary>
        /// Same per-reply pattern as the other processors. The only copied field is Version.
        /// </summary>
        GetVersionResult[] ProcessGetVersionReplies(GetVersionRequest req, List<RequestReply> list)
        {
            List<GetVersionResult> allResults = new List<GetVersionResult>();
            foreach (RequestReply rep in list)
            {
                GetVersionResult result = new GetVersionResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // A reply that fails to decode, or decodes to another response type,
                        // leaves Version unset and stores the exception.
                        GetVersionResponse r = (GetVersionResponse)req.BuildResponse(rep.Reply);
                        result.Version = r.Version;
                    }
                    catch (Exception e)
                    {
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }
        #endregion

        #region GetPublicFields
        /// <summary>
        /// Sends the same databaseID and fieldIndex to every target. Each device's Fields come back
        /// separately.
        /// </summary>
        public void GetPublicFieldsAsync(int databaseID, int fieldIndex, object userState)
        {
            GetPublicFieldsRequest req = new GetPublicFieldsRequest();
            req.DatabaseID = databaseID;
            req.FieldIndex = fieldIndex;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate(object sender, EventArgs e)
            {
                if (GetPublicFieldsCompleted != null)
                {
                    // Uses the dedicated processor so that Fields is copied from each decoded
                    // reply.
                    GetPublicFieldsResult[] results = ProcessGetPublicFieldsReplies(req, mtr.Replies);
                    GetPublicFieldsCompletedEventArgs args = new GetPublicFieldsCompletedEventArgs(results, userState);
                    GetPublicFieldsCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one GetPublicFieldsResult per reply. Fields is set only where Exception is
        /// null.
        /// </summary>
        public event EventHandler<GetPublicFieldsCompletedEventArgs> GetPublicFieldsCompleted;

        /// <summary>
        /// Same per-reply pattern as the other processors. The only copied field is Fields.
        /// </summary>
        GetPublicFieldsResult[] ProcessGetPublicFieldsReplies(GetPublicFieldsRequest req, List<RequestReply> list)
        {
            List<GetPublicFieldsResult> allResults = new List<GetPublicFieldsResult>();
            foreach (RequestReply rep in list)
            {
                GetPublicFieldsResult result = new GetPublicFieldsResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // A failure here is recorded on this device's result only. The loop
                        // continues with the next reply.
                        GetPublicFieldsResponse r = (GetPublicFieldsResponse)req.BuildResponse(rep.Reply);
                        result.Fields = r.Fields;
                    }
                    catch (Exception e)
                    {
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }
        #endregion

        #region SetContactlessKeys
        /// <summary>
        /// The keys array and sectorNumber are serialized once, and the same bytes go to every
        /// target.
        /// </summary>
        public void SetContactlessKeysAsync(int sectorNumber, byte[] keys, object userState)
        {
            SetContactlessKeysRequest req = new SetContactlessKeysRequest();
            req.SectorNumber = sectorNumber;
            req.Keys = keys;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate
            {
                if (SetContactlessKeysCompleted != null)
                {
                    // Processed by the shared ProcessCommandReplies because this reply carries no
                    // data to pass on.
                    CommandResult[] results = ProcessCommandReplies(req, mtr.Replies);
                    CommandCompletedEventArgs args = new CommandCompletedEventArgs(results, userState);
                    SetContactlessKeysCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one CommandResult per reply.
        /// </summary>
        public event EventHandler<CommandCompletedEventArgs> SetContactlessKeysCompleted;
        #endregion

        #region ContactlessRead
        /// <summary>
        /// All read settings are copied onto one request, so every target performs the same read
        /// with the same key selection and timeout.
        /// </summary>
        public void ContactlessReadAsync(ContactlessReadAction action, int firstBlockToRead, int numberOfBlocksToRead, ContactlessReadKey keyUsedToRead, int timeout, object userState)
        {
            ContactlessReadRequest req = new ContactlessReadRequest();
            req.Action = action;
            req.FirstBlockToRead = firstBlockToRead;
            req.NumberOfBlocksToRead = numberOfBlocksToRead;
            req.KeyUsedToRead = keyUsedToRead;
            req.Timeout = timeout;
            byte[] reqData = req.BuildRequest();
            MultipleTargetsRequest mtr = new MultipleTargetsRequest(m_targets, reqData);
            mtr.ExecuteCompleted += delegate
            {
                if (ContactlessReadCompleted != null)
                {
                    // Uses the dedicated processor so that CardData and SerialNumber are copied
                    // from each reply.
                    ContactlessReadResult[] results = ProcessContactlessReadReplies(req, mtr.Replies);
                    ContactlessReadCompletedEventArgs args = new ContactlessReadCompletedEventArgs(results, userState);
                    ContactlessReadCompleted(this, args);
                }
            };
            mtr.ExecuteAsync();
        }
        /// <summary>
        /// Raised with one ContactlessReadResult per reply. CardData and SerialNumber are set only
        /// where decoding succeeded.
        /// </summary>
        public event EventHandler<ContactlessReadCompletedEventArgs> ContactlessReadCompleted;

        /// <summary>
        /// Same per-reply pattern as the other processors. Two fields are copied from one decoded
        /// response.
        /// </summary>
        ContactlessReadResult[] ProcessContactlessReadReplies(ContactlessReadRequest req, List<RequestReply> list)
        {
            List<ContactlessReadResult> allResults = new List<ContactlessReadResult>();
            foreach (RequestReply rep in list)
            {
                ContactlessReadResult result = new ContactlessReadResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // If decoding throws, neither CardData nor SerialNumber is assigned, and
                        // the exception is stored on the result.
                        ContactlessReadResponse r = (ContactlessReadResponse)req.BuildResponse(rep.Reply);
                        result.CardData = r.CardData;
                        result.SerialNumber = r.SerialNumber;
                    }
                    catch (Exception e)
                    {
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        } 
        #endregion

        /// <summary>
        /// Shared by every command whose reply carries nothing the caller needs. It takes the
        /// IlvCommandRequest base type so that any such request can be passed in, and it produces
        /// one CommandResult per reply, in reply order.
        /// </summary>
        static CommandResult[] ProcessCommandReplies(IlvCommandRequest req, List<RequestReply> list)
        {
            List<CommandResult> allResults = new List<CommandResult>();
            foreach (RequestReply rep in list)
            {
                // The transport exception from the reply is kept. If it is non-null, decoding is
                // skipped entirely.
                CommandResult result = new CommandResult(rep.DeviceAddress, rep.Exception);
                allResults.Add(result);
                if (result.Exception == null)
                {
                    try
                    {
                        // The decoded response is discarded. The call still matters because an
                        // exception from it is what turns a malformed or error reply into a failed
                        // CommandResult.
                        req.BuildResponse(rep.Reply);
                    }
                    catch (Exception e)
                    {
                        // The decoding exception replaces the null Exception, so callers only need
                        // to test Exception to tell success from failure.
                        result.Exception = e;
                    }
                }
            }
            return allResults.ToArray();
        }

        #region Event args
        /// <summary>
        /// The base constructor gets a null error and cancelled set to false, so
        /// RaiseExceptionIfNecessary in Results never throws. Per-device failures are found only in
        /// each result's Exception.
        /// </summary>
        public class CommandCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private CommandResult[] m_results;

            public CommandCompletedEventArgs(CommandResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public CommandResult[] Results
            {
                get
                {
                    // Included to follow the AsyncCompletedEventArgs pattern. With the values
                    // passed to base, it returns without throwing.
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }
        }
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one
        /// GetConfigurationResult per reply.
        /// </summary>
        public class GetConfigurationCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private GetConfigurationResult[] m_results;

            public GetConfigurationCompletedEventArgs(GetConfigurationResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public GetConfigurationResult[] Results
            {
                get
                {
                    // Never throws here, because error is null and cancelled is false.
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        }
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one
        /// ReadFromKeyboardResult per reply.
        /// </summary>
        public class ReadFromKeyboardCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private ReadFromKeyboardResult[] m_results;

            public ReadFromKeyboardCompletedEventArgs(ReadFromKeyboardResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public ReadFromKeyboardResult[] Results
            {
                get
                {
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        } 
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one EnrollResult per
        /// reply.
        /// </summary>
        public class EnrollCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private EnrollResult[] m_results;

            public EnrollCompletedEventArgs(EnrollResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public EnrollResult[] Results
            {
                get
                {
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        }
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one
        /// AddDatabaseRecordResult per reply.
        /// </summary>
        public class AddDatabaseRecordCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private AddDatabaseRecordResult[] m_results;

            public AddDatabaseRecordCompletedEventArgs(AddDatabaseRecordResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public AddDatabaseRecordResult[] Results
            {
                get
                {
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        }
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one FindUserBaseResult
        /// per reply.
        /// </summary>
        public class FindUserBaseCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private FindUserBaseResult[] m_results;

            public FindUserBaseCompletedEventArgs(FindUserBaseResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public FindUserBaseResult[] Results
            {
                get
                {
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        }
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one IdentifyResult per
        /// reply.
        /// </summary>
        public class IdentifyCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private IdentifyResult[] m_results;

            public IdentifyCompletedEventArgs(IdentifyResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public IdentifyResult[] Results
            {
                get
                {
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        }
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one GetVersionResult per
        /// reply.
        /// </summary>
        public class GetVersionCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private GetVersionResult[] m_results;

            public GetVersionCompletedEventArgs(GetVersionResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public GetVersionResult[] Results
            {
                get
                {
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        }
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one
        /// GetPublicFieldsResult per reply.
        /// </summary>
        public class GetPublicFieldsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private GetPublicFieldsResult[] m_results;

            public GetPublicFieldsCompletedEventArgs(GetPublicFieldsResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public GetPublicFieldsResult[] Results
            {
                get
                {
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        }
        /// <summary>
        /// Same construction as CommandCompletedEventArgs. The array holds one
        /// ContactlessReadResult per reply.
        /// </summary>
        public class ContactlessReadCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
        {
            private ContactlessReadResult[] m_results;

            public ContactlessReadCompletedEventArgs(ContactlessReadResult[] results, object userState) :
                base(null, false, userState)
            {
                m_results = results;
            }

            public ContactlessReadResult[] Results
            {
                get
                {
                    // Never throws, because the base was given a null error and cancelled set to
                    // false. The array is returned as is, not copied.
                    RaiseExceptionIfNecessary();
                    return m_results;
                }
            }

        } 
        #endregion

    }
}
