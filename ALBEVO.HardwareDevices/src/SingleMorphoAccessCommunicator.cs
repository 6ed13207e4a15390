/*
 * Wraps a set of device commands, each offered as a blocking method and as an Async method paired
 * with a Completed event. Every call fills a command-specific request object, turns it into bytes
 * with BuildRequest, sends them through a new DeviceCommunicator built from the current
 * m_deviceAddress, and parses the reply bytes with the same request's BuildResponse. Blocking
 * methods go through the private GetResponse helpers and let any exception reach the caller. Async
 * methods instead catch transport and parse failures and hand them to subscribers in the event
 * args' Error. Commands that return nothing share CreateAsyncCompletedEventArgs, while commands
 * that return data use nested AsyncCompletedEventArgs subclasses that carry the extracted values.
 */
using System;
using System.ComponentModel;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Keeps no connection between calls. The only instance state is the address plus the event
    /// delegates, so several operations can be started on one instance, each on its own
    /// communicator.
    /// </summary>
    public class SingleMorphoAccessCommunicator
    {
        /// <summary>
        /// Read at the start of every command to build that command's DeviceCommunicator; nothing
        /// else in the class caches it.
        /// </summary>
        private DeviceAddress m_deviceAddress;

        /// <summary>
        /// The address is stored without any check, and every later command uses it as-is.
        /// </summary>
        public SingleMorphoAccessCommunicator(DeviceAddress deviceAddress)
        {
            m_deviceAddress = deviceAddress;
        }

        /// <summary>
        /// Setting it affects only commands started afterwards. An Async call already started keeps
        /// the communicator it built from the old address.
        /// </summary>
        public DeviceAddress DeviceAddress
        {
            get { return m_deviceAddress; }
            set { m_deviceAddress = value; }
        }
        

            #region Ping

            /// <summary>
            /// Sends a parameterless request and discards the parsed reply. Success means neither
            /// the send nor BuildResponse inside GetResponse threw.
            /// </summary>
            public void Ping()
            {

                PingRequest pingReq = new PingRequest();
                GetResponse(pingReq);

            }


            /// <summary>
            /// Same exchange as Ping without blocking. The outcome arrives through PingCompleted,
            /// and userState is handed back unchanged so a caller can match overlapping calls to
            /// their completions.
            /// </summary>
            public void PingAsync(object userState)
            {

                PingRequest pingReq = new PingRequest();
                // The request bytes are built before any handler is attached, so an exception from
                // BuildRequest is thrown to the caller of PingAsync rather than reported through
                // the event.
                byte[] req = pingReq.BuildRequest();
                // A fresh communicator per call. The handler below captures pingReq and userState,
                // so each pending call parses its own reply with its own request object.
                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        // With no subscriber the reply is dropped without being parsed, so neither
                        // a success nor an error from this call is observed anywhere.
                        if (PingCompleted == null)
                            return;

                        // A transport exception or an exception from BuildResponse becomes Error;
                        // otherwise Error stays null and the parsed response is thrown away.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, pingReq, userState);

                        PingCompleted(this, args);
                    }
                );
                // Starts the exchange; the handler has to be attached before this so a quick
                // completion is not missed.
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Raised with plain AsyncCompletedEventArgs. Cancelled is false on every path here, so
            /// handlers only need to test Error.
            /// </summary>
            public event EventHandler<AsyncCompletedEventArgs> PingCompleted;

            #endregion Ping

            #region SetConfiguration

            /// <summary>
            /// Sends config in the request and discards the parsed reply; a reply that
            /// BuildResponse rejects throws to the caller.
            /// </summary>
            public void SetConfiguration(MorphoAccessConfiguration config)
            {
                SetConfigurationRequest setConfigReq = new SetConfigurationRequest();
                // Assigned before serialization, because BuildRequest inside GetResponse reads the
                // request's properties when it produces the bytes.
                setConfigReq.Configuration = config;
                GetResponse(setConfigReq);
            }

            /// <summary>
            /// Non-blocking form of SetConfiguration; completion, with Error set on failure,
            /// arrives through SetConfigurationCompleted.
            /// </summary>
            public void SetConfigurationAsync(MorphoAccessConfiguration config, object userState)
            {
                SetConfigurationRequest setConfigReq = new SetConfigurationRequest();
                setConfigReq.Configuration = config;
                // The bytes sent are fixed here, so changes the caller makes to config after this
                // method returns do not alter what is transmitted.
                byte[] req = setConfigReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (SetConfigurationCompleted == null)
                            return;
                        // Parses the reply only to see whether BuildResponse accepts it; no
                        // configuration data is passed back.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, setConfigReq, userState);

                        SetConfigurationCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries no result beyond Error and the caller's userState.
            /// </summary>
            public event EventHandler<AsyncCompletedEventArgs> SetConfigurationCompleted;

            #endregion SetConfiguration

            #region GetConfiguration

            /// <summary>
            /// Returns the Configuration of the typed response. GetResponse&lt;T&gt; casts whatever
            /// BuildResponse produced, so a response of another class throws InvalidCastException
            /// here.
            /// </summary>
            public MorphoAccessConfiguration GetConfiguration()
            {
                GetConfigurationRequest getConfigReq = new GetConfigurationRequest();
                GetConfigurationResponse getConfigRep = GetResponse<GetConfigurationResponse>(getConfigReq);
                return getConfigRep.Configuration;
            }

            /// <summary>
            /// Follows the same Async sequence as PingAsync but, on success, copies the parsed
            /// Configuration into GetConfigurationCompletedEventArgs instead of only checking the
            /// reply.
            /// </summary>
            public void GetConfigurationAsync(object userState)
            {
                GetConfigurationRequest getConfigReq = new GetConfigurationRequest();
                byte[] req = getConfigReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (GetConfigurationCompleted == null)
                            return;

                        // Exactly one of the three branches below assigns args, so it is non-null
                        // by the time the event is raised.
                        GetConfigurationCompletedEventArgs args = null;

                        // Transport failure: no reply is available, so parsing is skipped and the
                        // communicator's exception is passed on as Error.
                        if (e.Exception != null)
                            args = new GetConfigurationCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                // Direct cast of the base response; a response of the wrong class
                                // throws InvalidCastException, which the catch below reports like
                                // any parse error.
                                GetConfigurationResponse getConfigResp = (GetConfigurationResponse)getConfigReq.BuildResponse(e.Reply);
                                args = new GetConfigurationCompletedEventArgs(getConfigResp.Configuration, userState);
                            }
                            catch (Exception ex)
                            {
                                // An exception from BuildResponse or the cast is reported through
                                // Error, so it reaches the subscriber instead of escaping from the
                                // communicator's completion callback.
                                args = new GetConfigurationCompletedEventArgs(ex, userState);
                            }
                        }

                        GetConfigurationCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Holds either an error or a configuration, chosen by which constructor is used; both
            /// constructors pass false for cancelled.
            /// </summary>
            public class GetConfigurationCompletedEventArgs : AsyncCompletedEventArgs
            {
                private MorphoAccessConfiguration m_config;

                /// <summary>
                /// Error form: m_config stays null.
                /// </summary>
                public GetConfigurationCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public GetConfigurationCompletedEventArgs(MorphoAccessConfiguration config, object userState)
                    : base(null, false, userState)
                {
                    m_config = config;
                }

                /// <summary>
                /// RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error when
                /// the operation failed, so reading Configuration after a failure throws instead of
                /// returning null.
                /// </summary>
                public MorphoAccessConfiguration Configuration
                {
                    get
                    {
                        RaiseExceptionIfNecessary();
                        return m_config;
                    }
                }
            }

            /// <summary>
            /// Subscribers receive the typed args; reading Configuration is how they get the result
            /// or, on failure, the wrapped exception.
            /// </summary>
            public event EventHandler<GetConfigurationCompletedEventArgs> GetConfigurationCompleted;

            #endregion GetConfiguration

            #region ReadFromKeyboard

            /// <summary>
            /// Sends timeout and prompt and returns InputContent from the parsed reply. Neither
            /// value is checked here; their limits and units belong to the request type.
            /// </summary>
            public string ReadFromKeyboard(int timeout, string prompt)
            {
                ReadFromKeyboardRequest readKeyboardReq = new ReadFromKeyboardRequest();
                readKeyboardReq.Timeout = timeout;
                readKeyboardReq.Prompt = prompt;
                ReadFromKeyboardResponse readKeyboardRep = GetResponse<ReadFromKeyboardResponse>(readKeyboardReq);
                return readKeyboardRep.InputContent;
            }

            /// <summary>
            /// Non-blocking form of ReadFromKeyboard; the entered text arrives in
            /// ReadFromKeyboardCompletedEventArgs.InputContent.
            /// </summary>
            public void ReadFromKeyboardAsync(int timeout, string prompt, object userState)
            {
                ReadFromKeyboardRequest readKeyboardReq = new ReadFromKeyboardRequest();
                readKeyboardReq.Timeout = timeout;
                readKeyboardReq.Prompt = prompt;
                // Serialized before the handler is attached, so a BuildRequest failure, for
                // example on the prompt, is thrown directly to this method's caller.
                byte[] req = readKeyboardReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (ReadFromKeyboardCompleted == null)
                            return;

                        // Set on exactly one of the paths below: transport error, parse error, or
                        // parsed input.
                        ReadFromKeyboardCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new ReadFromKeyboardCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                // The cast to ReadFromKeyboardResponse sits inside the try, so a
                                // reply of another response class ends up as Error rather than an
                                // unhandled exception.
                                ReadFromKeyboardResponse readKeyboardResp = (ReadFromKeyboardResponse)readKeyboardReq.BuildResponse(e.Reply);
                                args = new ReadFromKeyboardCompletedEventArgs(readKeyboardResp.InputContent, userState);
                            }
                            catch (Exception ex)
                            {
                                // Parse failures become Error; the subscriber is still notified.
                                args = new ReadFromKeyboardCompletedEventArgs(ex, userState);
                            }
                        }

                        ReadFromKeyboardCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Holds either the error or the text read from the device.
            /// </summary>
            public class ReadFromKeyboardCompletedEventArgs : AsyncCompletedEventArgs
            {
                private string m_inputContent;

                public ReadFromKeyboardCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public ReadFromKeyboardCompletedEventArgs(string inputContent, object userState)
                    : base(null, false, userState)
                {
                    m_inputContent = inputContent;
                }

                public string InputContent
                {
                    get
                    {
                        // Throws the wrapped Error when the read failed, so a failed read cannot
                        // be mistaken for empty input.
                        RaiseExceptionIfNecessary();
                        return m_inputContent;
                    }
                }
            }

            /// <summary>
            /// Raised once per completed ReadFromKeyboardAsync call that has at least one
            /// subscriber.
            /// </summary>
            public event EventHandler<ReadFromKeyboardCompletedEventArgs> ReadFromKeyboardCompleted;

            #endregion ReadFromKeyboard

            #region Enroll

            /// <summary>
            /// Sends the enrollment parameters and returns both biometric arrays through out
            /// parameters. They are assigned only after GetResponse returns, so when it throws
            /// neither out value is written.
            /// </summary>
            public void Enroll(
                int databaseID,
                int numberOfFingers,
                int timeout,
                string userID,
                bool saveRecord,
                out byte[] biometricData1,
                out byte[] biometricData2,
                string[] userDataFields)
            {
                EnrollRequest enrollReq = new EnrollRequest();
                enrollReq.DatabaseID = databaseID;
                enrollReq.NumberOfFingers = numberOfFingers;
                enrollReq.Timeout = timeout;
                enrollReq.UserID = userID;
                // saveRecord, userID and userDataFields are forwarded as given; what they cause on
                // the device is decided by EnrollRequest and the device.
                enrollReq.SaveRecord = saveRecord;
                enrollReq.UserDataFields = userDataFields;
                EnrollResponse enrollRep = GetResponse<EnrollResponse>(enrollReq);
                biometricData1 = enrollRep.BiometricData1;
                biometricData2 = enrollRep.BiometricData2;
            }

            /// <summary>
            /// Parameter order differs from Enroll: there are no out arrays, userDataFields comes
            /// before userState, and the results arrive in EnrollCompletedEventArgs.
            /// </summary>
            public void EnrollAsync(
                int databaseID,
                int numberOfFingers,
                int timeout,
                string userID,
                bool saveRecord,
                string[] userDataFields,
                object userState)
            {
                EnrollRequest enrollReq = new EnrollRequest();
                enrollReq.DatabaseID = databaseID;
                enrollReq.NumberOfFingers = numberOfFingers;
                enrollReq.Timeout = timeout;
                enrollReq.UserID = userID;
                enrollReq.SaveRecord = saveRecord;
                enrollReq.UserDataFields = userDataFields;
                // Built before the handler is attached, so errors in the enrollment parameters
                // surface as an exception from this call.
                byte[] req = enrollReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (EnrollCompleted == null)
                            return;

                        EnrollCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new EnrollCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                // Both biometric arrays come from this single parsed response and
                                // are handed on unchanged.
                                EnrollResponse enrollResp = (EnrollResponse)enrollReq.BuildResponse(e.Reply);
                                args = new EnrollCompletedEventArgs(enrollResp.BiometricData1, enrollResp.BiometricData2, userState);
                            }
                            catch (Exception ex)
                            {
                                // On failure the error constructor is used, leaving both arrays
                                // null.
                                args = new EnrollCompletedEventArgs(ex, userState);
                            }
                        }

                        EnrollCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or the two biometric arrays from one enrollment.
            /// </summary>
            public class EnrollCompletedEventArgs : AsyncCompletedEventArgs
            {
                private byte[] m_biometricData1;
                private byte[] m_biometricData2;

                public EnrollCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public EnrollCompletedEventArgs(byte[] biometricData1, byte[] biometricData2, object userState)
                    : base(null, false, userState)
                {
                    m_biometricData1 = biometricData1;
                    m_biometricData2 = biometricData2;
                }

                /// <summary>
                /// Unlike Configuration or InputContent, this getter does not call
                /// RaiseExceptionIfNecessary, so after a failure it returns null; handlers must
                /// check Error first.
                /// </summary>
                public byte[] BiometricData1
                {
                    get { return m_biometricData1; }
                }

                /// <summary>
                /// Same as BiometricData1: no error check, null after a failure.
                /// </summary>
                public byte[] BiometricData2
                {
                    get { return m_biometricData2; }
                }
            }

            /// <summary>
            /// Subscribers get the biometric arrays or an Error in the args.
            /// </summary>
            public event EventHandler<EnrollCompletedEventArgs> EnrollCompleted;

            #endregion Enroll

            #region CreateDatabase

            /// <summary>
            /// Sends the database layout (id, person count, fingers per person and field
            /// definitions) and discards the parsed reply.
            /// </summary>
            public void CreateDatabase(
                int databaseID,
                int personNumber,
                int numberOfFingersPerPerson,
                DatabaseField[] fields)
            {
                CreateDatabaseRequest createDBreq = new CreateDatabaseRequest();
                createDBreq.DatabaseID = databaseID;
                createDBreq.PersonNumber = personNumber;
                createDBreq.NumberOfFingersPerPerson = numberOfFingersPerPerson;
                createDBreq.Fields = fields;
                // The response is discarded; the call matters for its side effect and for
                // BuildResponse accepting the reply, which throws to the caller otherwise.
                GetResponse(createDBreq);
            }

            /// <summary>
            /// Non-blocking form of CreateDatabase, completing through CreateDatabaseCompleted with
            /// no result data.
            /// </summary>
            public void CreateDatabaseAsync(
                int databaseID,
                int personNumber,
                int numberOfFingersPerPerson,
                DatabaseField[] fields,
                object userState)
            {
                CreateDatabaseRequest createDBreq = new CreateDatabaseRequest();
                createDBreq.DatabaseID = databaseID;
                createDBreq.PersonNumber = personNumber;
                createDBreq.NumberOfFingersPerPerson = numberOfFingersPerPerson;
                createDBreq.Fields = fields;
                // fields is serialized here, so later changes to the array do not affect what is
                // sent.
                byte[] req = createDBreq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (CreateDatabaseCompleted == null)
                            return;

                        // The shared helper parses the reply only to turn a rejected reply into
                        // Error.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, createDBreq, userState);

                        CreateDatabaseCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Args hold only Error and userState.
            /// </summary>
            public event EventHandler<AsyncCompletedEventArgs> CreateDatabaseCompleted;

            #endregion CreateDatabase

            #region EraseAllDatabases

            /// <summary>
            /// Parameterless command whose reply is parsed and discarded; an exception is the only
            /// sign of failure.
            /// </summary>
            public void EraseAllDatabases()
            {
                EraseAllDatabasesRequest eraseAllDBreq = new EraseAllDatabasesRequest();
                GetResponse(eraseAllDBreq);
            }

            /// <summary>
            /// Non-blocking form of EraseAllDatabases; failure is visible only through Error on
            /// EraseAllDatabasesCompleted.
            /// </summary>
            public void EraseAllDatabasesAsync(object userState)
            {
                EraseAllDatabasesRequest eraseAllDBreq = new EraseAllDatabasesRequest();
                byte[] req = eraseAllDBreq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (EraseAllDatabasesCompleted == null)
                            return;

                        // Same outcome rules as every other no-result command: transport or parse
                        // exception means Error, otherwise success.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, eraseAllDBreq, userState);

                        EraseAllDatabasesCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            public event EventHandler<AsyncCompletedEventArgs> EraseAllDatabasesCompleted;

            #endregion EraseAllDatabases

            #region EraseAllRecords

            /// <summary>
            /// Sends only the database id; no range check is made here.
            /// </summary>
            public void EraseAllRecords(int databaseID)
            {
                EraseAllRecordsRequest eraseAllRecReq = new EraseAllRecordsRequest();
                eraseAllRecReq.DatabaseID = databaseID;
                GetResponse(eraseAllRecReq);
            }

            /// <summary>
            /// Non-blocking form of EraseAllRecords, reported through EraseAllRecordsCompleted.
            /// </summary>
            public void EraseAllRecordsAsync(int databaseID, object userState)
            {
                EraseAllRecordsRequest eraseAllRecReq = new EraseAllRecordsRequest();
                eraseAllRecReq.DatabaseID = databaseID;
                byte[] req = eraseAllRecReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (EraseAllRecordsCompleted == null)
                            return;

                        // Parsing still runs even though nothing is returned, so a reply the
                        // request rejects is not reported as success.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, eraseAllRecReq, userState);

                        EraseAllRecordsCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            public event EventHandler<AsyncCompletedEventArgs> EraseAllRecordsCompleted;

            #endregion EraseAllRecords

            #region AddDatabaseRecord

            /// <summary>
            /// Returns UserDatabaseIndex from the reply, the same-named value that
            /// RemoveDatabaseRecord accepts as userDBIndex and Identify reports.
            /// </summary>
            public int AddDatabaseRecord(
                int databaseID,
                byte[] template1,
                byte[] template2,
                string userID,
                string[] userDataFields)
            {
                AddDatabaseRecordRequest addDBrecReq = new AddDatabaseRecordRequest();
                addDBrecReq.DatabaseID = databaseID;
                addDBrecReq.Template1 = template1;
                addDBrecReq.Template2 = template2;
                addDBrecReq.UserID = userID;
                addDBrecReq.UserDataFields = userDataFields;
                // The generic overload casts the parsed response, so a reply of another response
                // class throws InvalidCastException here.
                AddDatabaseRecordResponse addDBrecRep = GetResponse<AddDatabaseRecordResponse>(addDBrecReq);
                return addDBrecRep.UserDatabaseIndex;
            }

            /// <summary>
            /// Non-blocking form of AddDatabaseRecord; the new index arrives in
            /// AddDatabaseRecordCompletedEventArgs.UserDatabaseIndex.
            /// </summary>
            public void AddDatabaseRecordAsync(
                int databaseID,
                byte[] template1,
                byte[] template2,
                string userID,
                string[] userDataFields,
                object userState)
            {
                AddDatabaseRecordRequest addDBrecReq = new AddDatabaseRecordRequest();
                addDBrecReq.DatabaseID = databaseID;
                addDBrecReq.Template1 = template1;
                addDBrecReq.Template2 = template2;
                addDBrecReq.UserID = userID;
                addDBrecReq.UserDataFields = userDataFields;
                // Both templates and the user fields are serialized now, so the caller may reuse
                // its arrays once this method returns.
                byte[] req = addDBrecReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (AddDatabaseRecordCompleted == null)
                            return;

                        AddDatabaseRecordCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new AddDatabaseRecordCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                // Parsing and the cast share the try, so either failure is
                                // delivered as Error.
                                AddDatabaseRecordResponse addDBrecResp = (AddDatabaseRecordResponse)addDBrecReq.BuildResponse(e.Reply);
                                args = new AddDatabaseRecordCompletedEventArgs(addDBrecResp.UserDatabaseIndex, userState);
                            }
                            catch (Exception ex)
                            {
                                args = new AddDatabaseRecordCompletedEventArgs(ex, userState);
                            }
                        }

                        AddDatabaseRecordCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or the index assigned to the added record.
            /// </summary>
            public class AddDatabaseRecordCompletedEventArgs : AsyncCompletedEventArgs
            {
                private int m_userDatabaseIndex;

                public AddDatabaseRecordCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public AddDatabaseRecordCompletedEventArgs(int userDatabaseIndex, object userState)
                    : base(null, false, userState)
                {
                    m_userDatabaseIndex = userDatabaseIndex;
                }

                public int UserDatabaseIndex
                {
                    get
                    {
                        // Throws the wrapped Error after a failure, so the default index 0 is
                        // never returned as if a record had been added.
                        RaiseExceptionIfNecessary();
                        return m_userDatabaseIndex;
                    }
                }
            }

            /// <summary>
            /// Raised once per completed AddDatabaseRecordAsync call that has a subscriber.
            /// </summary>
            public event EventHandler<AddDatabaseRecordCompletedEventArgs> AddDatabaseRecordCompleted;

            #endregion AddDatabaseRecord

            #region RemoveDatabaseRecord

            /// <summary>
            /// Both userID and userDBIndex are placed on the request whatever useUserID says; which
            /// one is encoded or used is decided inside RemoveDatabaseRecordRequest.
            /// </summary>
            public void RemoveDatabaseRecord(
                int databaseID,
                bool useUserID,
                string userID,
                int userDBIndex)
            {
                RemoveDatabaseRecordRequest removeDBrecReq = new RemoveDatabaseRecordRequest();
                removeDBrecReq.DatabaseID = databaseID;
                removeDBrecReq.UseUserID = useUserID;
                removeDBrecReq.UserID = userID;
                removeDBrecReq.UserDatabaseIndex = userDBIndex;
                // The parsed reply is discarded; a rejected reply throws to the caller.
                GetResponse(removeDBrecReq);
            }

            /// <summary>
            /// Non-blocking form of RemoveDatabaseRecord with the same four request values.
            /// </summary>
            public void RemoveDatabaseRecordAsync(
                int databaseID,
                bool useUserID,
                string userID,
                int userDBIndex,
                object userState)
            {
                RemoveDatabaseRecordRequest removeDBrecReq = new RemoveDatabaseRecordRequest();
                removeDBrecReq.DatabaseID = databaseID;
                removeDBrecReq.UseUserID = useUserID;
                removeDBrecReq.UserID = userID;
                removeDBrecReq.UserDatabaseIndex = userDBIndex;
                byte[] req = removeDBrecReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (RemoveDatabaseRecordCompleted == null)
                            return;

                        // Only success or Error is reported; no record details come back.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, removeDBrecReq, userState);

                        RemoveDatabaseRecordCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Args hold only Error and userState.
            /// </summary>
            public event EventHandler<AsyncCompletedEventArgs> RemoveDatabaseRecordCompleted;

            #endregion RemoveDatabaseRecord

            #region FindUserBase

            /// <summary>
            /// Returns the found index through the out parameter recordIndex rather than a return
            /// value; startRecordOffset, fieldIndex and dataToFind are forwarded unchecked.
            /// </summary>
            public void FindUserBase(
                int databaseID,
                int startRecordOffset,
                int fieldIndex,
                string dataToFind,
                out int recordIndex)
            {
                FindUserBaseRequest findUBreq = new FindUserBaseRequest();
                findUBreq.DatabaseID = databaseID;
                findUBreq.StartRecordOffset = startRecordOffset;
                findUBreq.FieldIndex = fieldIndex;
                findUBreq.DataToFind = dataToFind;
                FindUserBaseResponse findUBrep = GetResponse<FindUserBaseResponse>(findUBreq);
                // Assigned only after a successful parse; when GetResponse throws, recordIndex is
                // never set.
                recordIndex = findUBrep.RecordIndex;
            }

            /// <summary>
            /// Non-blocking form of FindUserBase; the index arrives in
            /// FindUserBaseCompletedEventArgs.RecordIndex.
            /// </summary>
            public void FindUserBaseAsync(
                int databaseID,
                int startRecordOffset,
                int fieldIndex,
                string dataToFind,
                object userState)
            {
                FindUserBaseRequest findUBreq = new FindUserBaseRequest();
                findUBreq.DatabaseID = databaseID;
                findUBreq.StartRecordOffset = startRecordOffset;
                findUBreq.FieldIndex = fieldIndex;
                findUBreq.DataToFind = dataToFind;
                byte[] req = findUBreq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (FindUserBaseCompleted == null)
                            return;

                        FindUserBaseCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new FindUserBaseCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                FindUserBaseResponse findUBresp = (FindUserBaseResponse)findUBreq.BuildResponse(e.Reply);
                                // RecordIndex is copied straight from the response with no check
                                // for a not-found value.
                                args = new FindUserBaseCompletedEventArgs(findUBresp.RecordIndex, userState);
                            }
                            catch (Exception ex)
                            {
                                args = new FindUserBaseCompletedEventArgs(ex, userState);
                            }
                        }

                        FindUserBaseCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or a record index.
            /// </summary>
            public class FindUserBaseCompletedEventArgs : AsyncCompletedEventArgs
            {
                private int m_recordIndex;

                public FindUserBaseCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public FindUserBaseCompletedEventArgs(int recordIndex, object userState)
                    : base(null, false, userState)
                {
                    m_recordIndex = recordIndex;
                }

                /// <summary>
                /// No RaiseExceptionIfNecessary call: after a failure this returns 0, which a
                /// handler must not read as a found index, so Error has to be checked first.
                /// </summary>
                public int RecordIndex { get { return m_recordIndex; } }
            }

            /// <summary>
            /// Subscribers receive the record index or an Error.
            /// </summary>
            public event EventHandler<FindUserBaseCompletedEventArgs> FindUserBaseCompleted;

            #endregion FindUserBase

            #region Identify

            /// <summary>
            /// The blocking form returns only the index; the response's UserID, which IdentifyAsync
            /// does pass on, is not returned here.
            /// </summary>
            public void Identify(int databaseID, int timeout, int matchingThreshold, out int userDatabaseIndex)
            {
                IdentifyRequest identifyReq = new IdentifyRequest();
                identifyReq.DatabaseID = databaseID;
                identifyReq.Timeout = timeout;
                identifyReq.MatchingThreshold = matchingThreshold;
                IdentifyResponse identifyRep = GetResponse<IdentifyResponse>(identifyReq);
                // Set only after a successful parse; on an exception the out value is not written.
                userDatabaseIndex = identifyRep.UserDatabaseIndex;
            }

            /// <summary>
            /// Non-blocking form of Identify that reports both the matched index and the UserID
            /// from the reply.
            /// </summary>
            public void IdentifyAsync(int databaseID, int timeout, int matchingThreshold, object userState)
            {
                IdentifyRequest identifyReq = new IdentifyRequest();
                identifyReq.DatabaseID = databaseID;
                identifyReq.Timeout = timeout;
                identifyReq.MatchingThreshold = matchingThreshold;
                byte[] req = identifyReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (IdentifyCompleted == null)
                            return;

                        IdentifyCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new IdentifyCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                IdentifyResponse identifyResp = (IdentifyResponse)identifyReq.BuildResponse(e.Reply);
                                // Both UserDatabaseIndex and UserID are taken from the same parsed
                                // response.
                                args = new IdentifyCompletedEventArgs(identifyResp.UserDatabaseIndex, identifyResp.UserID, userState);
                            }
                            catch (Exception ex)
                            {
                                args = new IdentifyCompletedEventArgs(ex, userState);
                            }
                        }

                        IdentifyCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or the index and user id of the match.
            /// </summary>
            public class IdentifyCompletedEventArgs : AsyncCompletedEventArgs
            {
                private int m_userDatabaseIndex;
                private string m_userID;

                public IdentifyCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public IdentifyCompletedEventArgs(int userDatabaseIndex, string userID, object userState)
                    : base(null, false, userState)
                {
                    m_userDatabaseIndex = userDatabaseIndex;
                    m_userID = userID;
                }

                /// <summary>
                /// Neither getter checks Error: after a failure UserDatabaseIndex is 0 and UserID
                /// is null.
                /// </summary>
                public int UserDatabaseIndex { get { return m_userDatabaseIndex; } }
                public string UserID { get { return m_userID; } }
            }

            /// <summary>
            /// Subscribers get the match details or an Error.
            /// </summary>
            public event EventHandler<IdentifyCompletedEventArgs> IdentifyCompleted;

            #endregion Identify

            #region GetVersion

            /// <summary>
            /// Parameterless query returning the Version object from the typed response.
            /// </summary>
            public MorphoAccessVersion GetVersion()
            {
                GetVersionRequest getVersionReq = new GetVersionRequest();
                GetVersionResponse getVersionRep = GetResponse<GetVersionResponse>(getVersionReq);
                return getVersionRep.Version;
            }

            /// <summary>
            /// Non-blocking form of GetVersion; the version arrives in
            /// GetVersionCompletedEventArgs.Version.
            /// </summary>
            public void GetVersionAsync(object userState)
            {
                GetVersionRequest getVersionReq = new GetVersionRequest();
                byte[] req = getVersionReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (GetVersionCompleted == null)
                            return;

                        GetVersionCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new GetVersionCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                // Cast and parse run inside the try so any failure is reported
                                // through Error.
                                GetVersionResponse getVersionResp = (GetVersionResponse)getVersionReq.BuildResponse(e.Reply);
                                args = new GetVersionCompletedEventArgs(getVersionResp.Version, userState);
                            }
                            catch (Exception ex)
                            {
                                args = new GetVersionCompletedEventArgs(ex, userState);
                            }
                        }

                        GetVersionCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or the device's version data.
            /// </summary>
            public class GetVersionCompletedEventArgs : AsyncCompletedEventArgs
            {
                private MorphoAccessVersion m_version;

                public GetVersionCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public GetVersionCompletedEventArgs(MorphoAccessVersion version, object userState)
                    : base(null, false, userState)
                {
                    m_version = version;
                }

                public MorphoAccessVersion Version
                {
                    get
                    {
                        // Throws the wrapped Error after a failure rather than returning null.
                        RaiseExceptionIfNecessary();
                        return m_version;
                    }
                }
            }

            /// <summary>
            /// Raised once per completed GetVersionAsync call that has a subscriber.
            /// </summary>
            public event EventHandler<GetVersionCompletedEventArgs> GetVersionCompleted;

            #endregion GetVersion

            #region GetPublicFields

            /// <summary>
            /// Returns the FieldContent array from the reply for the given database and field
            /// index; both ints are forwarded unchecked.
            /// </summary>
            public FieldContent[] GetPublicFields(int databaseID, int fieldIndex)
            {
                GetPublicFieldsRequest getPublicFieldsReq = new GetPublicFieldsRequest();
                getPublicFieldsReq.DatabaseID = databaseID;
                getPublicFieldsReq.FieldIndex = fieldIndex;
                GetPublicFieldsResponse getPublicFieldsRep = GetResponse<GetPublicFieldsResponse>(getPublicFieldsReq);
                return getPublicFieldsRep.Fields;
            }

            /// <summary>
            /// Non-blocking form of GetPublicFields; the array arrives in
            /// GetPublicFieldsCompletedEventArgs.Fields.
            /// </summary>
            public void GetPublicFieldsAsync(int databaseID, int fieldIndex, object userState)
            {
                GetPublicFieldsRequest getPublicFieldsReq = new GetPublicFieldsRequest();
                getPublicFieldsReq.DatabaseID = databaseID;
                getPublicFieldsReq.FieldIndex = fieldIndex;
                byte[] req = getPublicFieldsReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (GetPublicFieldsCompleted == null)
                            return;

                        GetPublicFieldsCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new GetPublicFieldsCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                // Fields is handed on exactly as the response holds it, without
                                // copying or filtering.
                                GetPublicFieldsResponse getPublicFieldsResp = (GetPublicFieldsResponse)getPublicFieldsReq.BuildResponse(e.Reply);
                                args = new GetPublicFieldsCompletedEventArgs(getPublicFieldsResp.Fields, userState);
                            }
                            catch (Exception ex)
                            {
                                args = new GetPublicFieldsCompletedEventArgs(ex, userState);
                            }
                        }

                        GetPublicFieldsCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or the field contents.
            /// </summary>
            public class GetPublicFieldsCompletedEventArgs : AsyncCompletedEventArgs
            {
                private FieldContent[] m_fields;

                public GetPublicFieldsCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public GetPublicFieldsCompletedEventArgs(FieldContent[] fields, object userState)
                    : base(null, false, userState)
                {
                    m_fields = fields;
                }

                /// <summary>
                /// No error check here: after a failure this returns null rather than throwing, so
                /// Error must be tested first.
                /// </summary>
                public FieldContent[] Fields { get { return m_fields; } }
            }

            /// <summary>
            /// Subscribers get the field contents or an Error.
            /// </summary>
            public event EventHandler<GetPublicFieldsCompletedEventArgs> GetPublicFieldsCompleted;

            #endregion GetPublicFields

            #region SetContactlessKeys

            /// <summary>
            /// sectorNumber and keys go straight onto the request without checks; the parsed reply
            /// is discarded.
            /// </summary>
            public void SetContactlessKeys(int sectorNumber, byte[] keys)
            {
                SetContactlessKeysRequest setContactlessKeysReq = new SetContactlessKeysRequest();
                setContactlessKeysReq.SectorNumber = sectorNumber;
                setContactlessKeysReq.Keys = keys;
                GetResponse(setContactlessKeysReq);
            }

            /// <summary>
            /// BuildRequest runs before this returns, so the keys are already serialized when the
            /// caller gets control back.
            /// </summary>
            public void SetContactlessKeysAsync(int sectorNumber, byte[] keys, object userState)
            {
                SetContactlessKeysRequest setContactlessKeysReq = new SetContactlessKeysRequest();
                setContactlessKeysReq.SectorNumber = sectorNumber;
                setContactlessKeysReq.Keys = keys;
                byte[] req = setContactlessKeysReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (SetContactlessKeysCompleted == null)
                            return;

                        // Success means only that BuildResponse accepted the reply; nothing is
                        // read back.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, setContactlessKeysReq, userState);

                        SetContactlessKeysCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Args hold only Error and userState.
            /// </summary>
            public event EventHandler<AsyncCompletedEventArgs> SetContactlessKeysCompleted;

            #endregion SetContactlessKeys

            #region ContactlessRead

            /// <summary>
            /// Returns two values through out parameters, the card data bytes and the serial
            /// number, both from one parsed response; neither is written when GetResponse throws.
            /// </summary>
            public void ContactlessRead(
                ContactlessReadAction action,
                int firstBlockToRead,
                int numberOfBlocksToRead,
                ContactlessReadKey keyUsedToRead,
                int timeout,
                out byte[] cardData,
                out string serialNumber)
            {
                ContactlessReadRequest contactlessReadReq = new ContactlessReadRequest();
                contactlessReadReq.Action = action;
                contactlessReadReq.FirstBlockToRead = firstBlockToRead;
                contactlessReadReq.NumberOfBlocksToRead = numberOfBlocksToRead;
                contactlessReadReq.KeyUsedToRead = keyUsedToRead;
                contactlessReadReq.Timeout = timeout;
                ContactlessReadResponse contactlessReadRep = GetResponse<ContactlessReadResponse>(contactlessReadReq);
                cardData = contactlessReadRep.CardData;
                serialNumber = contactlessReadRep.SerialNumber;
            }

            /// <summary>
            /// Non-blocking form of ContactlessRead with the same five request values; results
            /// arrive in ContactlessReadCompletedEventArgs.
            /// </summary>
            public void ContactlessReadAsync(
                ContactlessReadAction action,
                int firstBlockToRead,
                int numberOfBlocksToRead,
                ContactlessReadKey keyUsedToRead,
                int timeout,
                object userState)
            {
                ContactlessReadRequest contactlessReadReq = new ContactlessReadRequest();
                contactlessReadReq.Action = action;
                contactlessReadReq.FirstBlockToRead = firstBlockToRead;
                contactlessReadReq.NumberOfBlocksToRead = numberOfBlocksToRead;
                contactlessReadReq.KeyUsedToRead = keyUsedToRead;
                contactlessReadReq.Timeout = timeout;
                byte[] req = contactlessReadReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (ContactlessReadCompleted == null)
                            return;

                        ContactlessReadCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new ContactlessReadCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                ContactlessReadResponse contactlessReadResp = (ContactlessReadResponse)contactlessReadReq.BuildResponse(e.Reply);
                                // Card data and serial number are copied from the same response,
                                // so they always describe the same reply.
                                args = new ContactlessReadCompletedEventArgs(contactlessReadResp.CardData, contactlessReadResp.SerialNumber, userState);
                            }
                            catch (Exception ex)
                            {
                                args = new ContactlessReadCompletedEventArgs(ex, userState);
                            }
                        }

                        ContactlessReadCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or the data and serial number read from a card.
            /// </summary>
            public class ContactlessReadCompletedEventArgs : AsyncCompletedEventArgs
            {
                private byte[] m_cardData;
                private string m_serialNumber;

                public ContactlessReadCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public ContactlessReadCompletedEventArgs(byte[] cardData, string serialNumber, object userState)
                    : base(null, false, userState)
                {
                    m_cardData = cardData;
                    m_serialNumber = serialNumber;
                }

                /// <summary>
                /// Neither getter checks Error; after a failure CardData and SerialNumber are both
                /// null.
                /// </summary>
                public byte[] CardData { get { return m_cardData; } }
                public string SerialNumber { get { return m_serialNumber; } }
            }

            /// <summary>
            /// Subscribers get the card data or an Error.
            /// </summary>
            public event EventHandler<ContactlessReadCompletedEventArgs> ContactlessReadCompleted;

            #endregion ContactlessRead

            #region GetLogStatus

            /// <summary>
            /// Parameterless query returning the LogStatus of the typed response.
            /// </summary>
            public LogStatus GetLogStatus()
            {
                GetLogStatusRequest getLogStatusReq = new GetLogStatusRequest();
                GetLogStatusResponse getLogStatusRep = GetResponse<GetLogStatusResponse>(getLogStatusReq);
                return getLogStatusRep.LogStatus;
            }

            /// <summary>
            /// Non-blocking form of GetLogStatus; the status arrives in
            /// GetLogStatusCompletedEventArgs.LogStatus.
            /// </summary>
            public void GetLogStatusAsync(object userState)
            {
                GetLogStatusRequest getLogStatusReq = new GetLogStatusRequest();
                byte[] req = getLogStatusReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (GetLogStatusCompleted == null)
                            return;

                        GetLogStatusCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new GetLogStatusCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                // Cast and parse are both inside the try, so a wrong response
                                // class becomes Error.
                                GetLogStatusResponse getLogStatusResp = (GetLogStatusResponse)getLogStatusReq.BuildResponse(e.Reply);
                                args = new GetLogStatusCompletedEventArgs(getLogStatusResp.LogStatus, userState);
                            }
                            catch (Exception ex)
                            {
                                args = new GetLogStatusCompletedEventArgs(ex, userState);
                            }
                        }

                        GetLogStatusCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or the log status.
            /// </summary>
            public class GetLogStatusCompletedEventArgs : AsyncCompletedEventArgs
            {
                private LogStatus m_logStatus;

                public GetLogStatusCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public GetLogStatusCompletedEventArgs(LogStatus logStatus, object userState)
                    : base(null, false, userState)
                {
                    m_logStatus = logStatus;
                }

                public LogStatus LogStatus
                {
                    get
                    {
                        // Throws the wrapped Error after a failure, so a failed query cannot be
                        // read as a default status.
                        RaiseExceptionIfNecessary();
                        return m_logStatus;
                    }
                }
            }

            /// <summary>
            /// Raised once per completed GetLogStatusAsync call that has a subscriber.
            /// </summary>
            public event EventHandler<GetLogStatusCompletedEventArgs> GetLogStatusCompleted;

            #endregion GetLogStatus

            #region GetLog

            /// <summary>
            /// offsetFromCurrentLine and numberOfLines are forwarded unchecked; a zero or negative
            /// count reaches the request as given, and the returned array is whatever the response
            /// holds.
            /// </summary>
            public LogEntry[] GetLog(int offsetFromCurrentLine, int numberOfLines)
            {
                GetLogRequest getLogReq = new GetLogRequest();
                getLogReq.OffsetFromCurrentLine = offsetFromCurrentLine;
                getLogReq.NumberOfLines = numberOfLines;
                GetLogResponse getLogRep = GetResponse<GetLogResponse>(getLogReq);
                return getLogRep.LogEntries;
            }

            /// <summary>
            /// Non-blocking form of GetLog; the entries arrive in
            /// GetLogCompletedEventArgs.LogEntries.
            /// </summary>
            public void GetLogAsync(int offsetFromCurrentLine, int numberOfLines, object userState)
            {
                GetLogRequest getLogReq = new GetLogRequest();
                getLogReq.OffsetFromCurrentLine = offsetFromCurrentLine;
                getLogReq.NumberOfLines = numberOfLines;
                byte[] req = getLogReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (GetLogCompleted == null)
                            return;

                        GetLogCompletedEventArgs args = null;

                        if (e.Exception != null)
                            args = new GetLogCompletedEventArgs(e.Exception, userState);
                        else
                        {
                            try
                            {
                                // The entries array is taken from the response as-is.
                                GetLogResponse getLogResp = (GetLogResponse)getLogReq.BuildResponse(e.Reply);
                                args = new GetLogCompletedEventArgs(getLogResp.LogEntries, userState);
                            }
                            catch (Exception ex)
                            {
                                args = new GetLogCompletedEventArgs(ex, userState);
                            }
                        }

                        GetLogCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Carries either an error or the log entries that were read.
            /// </summary>
            public class GetLogCompletedEventArgs : AsyncCompletedEventArgs
            {
                private LogEntry[] m_logEntries;

                public GetLogCompletedEventArgs(Exception error, object userState)
                    : base(error, false, userState)
                {
                }

                public GetLogCompletedEventArgs(LogEntry[] logEntries, object userState)
                    : base(null, false, userState)
                {
                    m_logEntries = logEntries;
                }

                public LogEntry[] LogEntries
                {
                    get
                    {
                        // Throws the wrapped Error after a failure instead of returning null.
                        RaiseExceptionIfNecessary();
                        return m_logEntries;
                    }
                }
            }

            /// <summary>
            /// Subscribers get the entries or an Error.
            /// </summary>
            public event EventHandler<GetLogCompletedEventArgs> GetLogCompleted;

            #endregion GetLog

            #region EraseLog

            /// <summary>
            /// Parameterless command; the parsed reply is discarded and only an exception signals
            /// failure.
            /// </summary>
            public void EraseLog()
            {
                EraseLogRequest eraseLogReq = new EraseLogRequest();
                GetResponse(eraseLogReq);
            }

            /// <summary>
            /// Non-blocking form of EraseLog, reported through EraseLogCompleted.
            /// </summary>
            public void EraseLogAsync(object userState)
            {
                EraseLogRequest eraseLogReq = new EraseLogRequest();
                byte[] req = eraseLogReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (EraseLogCompleted == null)
                            return;

                        // Parsing is still done so a rejected reply becomes Error instead of a
                        // silent success.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, eraseLogReq, userState);

                        EraseLogCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Args hold only Error and userState.
            /// </summary>
            public event EventHandler<AsyncCompletedEventArgs> EraseLogCompleted;

            #endregion EraseLog

            #region SetDistantSession

            /// <summary>
            /// Sends the chosen mode and discards the parsed reply.
            /// </summary>
            public void SetDistantSession(DistantSessionMode mode)
            {
                SetDistantSessionRequest setDistantSessionReq = new SetDistantSessionRequest();
                setDistantSessionReq.Mode = mode;
                GetResponse(setDistantSessionReq);
            }

            /// <summary>
            /// Non-blocking form of SetDistantSession, reported through SetDistantSessionCompleted.
            /// </summary>
            public void SetDistantSessionAsync(DistantSessionMode mode, object userState)
            {
                SetDistantSessionRequest setDistantSessionReq = new SetDistantSessionRequest();
                setDistantSessionReq.Mode = mode;
                byte[] req = setDistantSessionReq.BuildRequest();

                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                communicator.GetReplyCompleted += new EventHandler<GetReplyCompletedEventArgs>(
                    delegate(object sender, GetReplyCompletedEventArgs e)
                    {
                        if (SetDistantSessionCompleted == null)
                            return;

                        // Same outcome rules as the other no-result commands.
                        AsyncCompletedEventArgs args = CreateAsyncCompletedEventArgs(e, setDistantSessionReq, userState);

                        SetDistantSessionCompleted(this, args);
                    }
                );
                communicator.GetReplyAsync(req);
            }

            /// <summary>
            /// Args hold only Error and userState.
            /// </summary>
            public event EventHandler<AsyncCompletedEventArgs> SetDistantSessionCompleted;

            #endregion SetDistantSession

            #region Helpers

            /// <summary>
            /// Typed wrapper over the untyped exchange. The constraint only limits T to response
            /// types; the cast at run time throws InvalidCastException when BuildResponse returns a
            /// different response class.
            /// </summary>
            private T GetResponse<T>(IlvCommandRequest request)
                where T : IlvCommandResponse
            {
                return (T)GetResponse(request);
            }

            /// <summary>
            /// The blocking exchange behind every synchronous command: build the bytes, send them
            /// on a new communicator made from the current address, wait for the reply, then parse
            /// it. Nothing is caught, so send and parse exceptions reach the public method's
            /// caller.
            /// </summary>
            private IlvCommandResponse GetResponse(IlvCommandRequest request)
            {
                byte[] req = request.BuildRequest();
                // A new communicator for each call, so the address in use is the one current at
                // this moment.
                DeviceCommunicator communicator = new DeviceCommunicator(m_deviceAddress);
                byte[] rep = communicator.GetReply(req);
                // The same request instance that produced the bytes also parses the reply.
                return request.BuildResponse(rep);
            }

            /// <summary>
            /// Shared completion step for Async commands that report no data. The reply is still
            /// parsed, so one that BuildResponse rejects becomes an error in the args rather than a
            /// silent success.
            /// </summary>
            private static AsyncCompletedEventArgs CreateAsyncCompletedEventArgs(
                GetReplyCompletedEventArgs e,
                IlvCommandRequest req,
                object userState)
            {
                AsyncCompletedEventArgs args = null;

                // A transport error takes precedence, and parsing is not attempted without a
                // reply.
                if (e.Exception != null)
                    args = new AsyncCompletedEventArgs(e.Exception, false, userState);
                else
                {
                    try
                    {
                        // The parsed response is discarded; only whether BuildResponse throws
                        // matters.
                        req.BuildResponse(e.Reply);
                        args = new AsyncCompletedEventArgs(null, false, userState);
                    }
                    catch (Exception ex)
                    {
                        // Any exception from parsing, of whatever type, is wrapped into the args
                        // with cancelled false.
                        args = new AsyncCompletedEventArgs(ex, false, userState);
                    }
                }

                // Non-null on every path: one of the three branches above has assigned it.
                return args;
            }

            #endregion Helpers
    }
}
