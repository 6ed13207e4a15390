using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using MorphoAccessStandIn;
using Xunit;
using static ALBEVO.HardwareDevices.Tests.Terminals;
using Multi = ALBEVO.HardwareDevices.MultipleMorphoAccessCommunicator;
using Single = ALBEVO.HardwareDevices.SingleMorphoAccessCommunicator;

namespace ALBEVO.HardwareDevices.Tests
{
    /// <summary>
    /// One test a job, each through the blocking and Async forms of SingleMorphoAccessCommunicator
    /// and, where it has the command, MultipleMorphoAccessCommunicator with two terminals.
    /// </summary>
    public class CommunicatorTests
    {
        /// <summary>
        /// Database layout used throughout: field 0 is a public Name of size 20, and field 1 is a
        /// private Pin of size 4. GetPublicFields relies on field 1 being private to get an error
        /// status back.
        /// </summary>
        private static readonly DatabaseField[] s_fields = { new DatabaseField("Name", 20, true), new DatabaseField("Pin", 4, false) };

        private static void MakeDatabase(TerminalStandIn terminal)
        {
            new Single(Address(terminal)).CreateDatabase(1, 100, 2, s_fields);
        }

        [Fact]
        public void Ping()
        {
            using (Terminals t = new Terminals())
            {
                t.Single.Ping();
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.PingCompleted += h, () => t.Single.PingAsync(null)).Error);
                t.AssertBothOk(Await<Multi.CommandCompletedEventArgs>(h => t.Multiple.PingCompleted += h, () => t.Multiple.PingAsync(null)).Results);
                // A's Commands list records the command byte of each request it received. It shows
                // three Pings with byte 8: the blocking call, the Async call, and A's share of the
                // Multiple call.
                Assert.Equal(new byte[] { 8, 8, 8 }, t.A.Commands.ToArray());
            }
        }

        [Fact]
        public void SetAndGetConfiguration()
        {
            using (Terminals t = new Terminals())
            {
                MorphoAccessConfiguration config = new MorphoAccessConfiguration();
                config.Parameters["volume"] = "5";
                t.Single.SetConfiguration(config);
                // Round trip on A: the value written by SetConfiguration is read back unchanged by
                // GetConfiguration.
                Assert.Equal("5", t.Single.GetConfiguration().Parameters["volume"]);

                // config now holds both volume and language, and every parameter in it is sent.
                config.Parameters["language"] = "pt";
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.SetConfigurationCompleted += h, () => t.Single.SetConfigurationAsync(config, null)).Error);
                Assert.Equal("pt", Await<Single.GetConfigurationCompletedEventArgs>(h => t.Single.GetConfigurationCompleted += h, () => t.Single.GetConfigurationAsync(null)).Configuration.Parameters["language"]);

                // volume is overwritten with 7 and sent to both terminals; each GetConfiguration
                // result must then report 7.
                config.Parameters["volume"] = "7";
                t.AssertBothOk(Await<Multi.CommandCompletedEventArgs>(h => t.Multiple.SetConfigurationCompleted += h, () => t.Multiple.SetConfigurationAsync(config, null)).Results);
                GetConfigurationResult[] results = Await<Multi.GetConfigurationCompletedEventArgs>(h => t.Multiple.GetConfigurationCompleted += h, () => t.Multiple.GetConfigurationAsync(null)).Results;
                t.AssertBothOk(results);
                Assert.All(results, r => Assert.Equal("7", r.Configuration.Parameters["volume"]));
            }
        }

        [Fact]
        public void ReadFromKeyboard()
        {
            using (Terminals t = new Terminals())
            {
                // Each terminal gets different input so the Multiple results show which reply came
                // from which terminal.
                t.A.KeyboardInput = "1234";
                t.B.KeyboardInput = "5678";
                // The single communicator reads from A only, so it gets "1234".
                Assert.Equal("1234", t.Single.ReadFromKeyboard(10, "PIN?"));
                Assert.Equal("1234", Await<Single.ReadFromKeyboardCompletedEventArgs>(h => t.Single.ReadFromKeyboardCompleted += h, () => t.Single.ReadFromKeyboardAsync(10, "PIN?", null)).InputContent);
                ReadFromKeyboardResult[] results = Await<Multi.ReadFromKeyboardCompletedEventArgs>(h => t.Multiple.ReadFromKeyboardCompleted += h, () => t.Multiple.ReadFromKeyboardAsync(10, "PIN?", null)).Results;
                t.AssertBothOk(results);
                // Results are in target order: A's input first, then B's.
                Assert.Equal(new[] { "1234", "5678" }, results.Select(r => r.InputContent));
            }
        }

        [Fact]
        public void EnrollSavedOrNot()
        {
            using (Terminals t = new Terminals())
            {
                MakeDatabase(t.A);
                MakeDatabase(t.B);
                t.A.Finger = new byte[] { 1, 2, 3 };
                t.B.Finger = new byte[] { 4, 5 };
                byte[] data1, data2;
                // With 2 as the second argument, a second data block comes back as well. With the
                // save flag false, nothing is written to A's database 1.
                t.Single.Enroll(1, 2, 10, "u1", false, out data1, out data2, new[] { "Ana", "1111" });
                Assert.Equal(new byte[] { 1, 2, 3 }, data1);
                Assert.NotNull(data2);
                Assert.Empty(t.A.Databases[1].Records);

                // With 1 as the second argument, data2 is null. With the save flag true, the
                // record is stored with its user ID and field values.
                t.Single.Enroll(1, 1, 10, "u1", true, out data1, out data2, new[] { "Ana", "1111" });
                Assert.Null(data2);
                Assert.Equal("u1", t.A.Databases[1].Records[0].UserID);
                Assert.Equal(new[] { "Ana", "1111" }, t.A.Databases[1].Records[0].Fields);

                // Null field values are accepted here; A's database now holds u1 and u2.
                Single.EnrollCompletedEventArgs single = Await<Single.EnrollCompletedEventArgs>(h => t.Single.EnrollCompleted += h, () => t.Single.EnrollAsync(1, 1, 10, "u2", true, null, null));
                Assert.Null(single.Error);
                Assert.Equal(new byte[] { 1, 2, 3 }, single.BiometricData1);

                // A ends with three records (u1, u2, u3), while u3 is B's first record. results[1]
                // carries B's finger bytes {4, 5}.
                EnrollResult[] results = Await<Multi.EnrollCompletedEventArgs>(h => t.Multiple.EnrollCompleted += h, () => t.Multiple.EnrollAsync(1, 1, 10, "u3", true, null, null)).Results;
                t.AssertBothOk(results);
                Assert.Equal(new byte[] { 4, 5 }, results[1].BiometricData1);
                Assert.Equal(3, t.A.Databases[1].Records.Count);
                Assert.Equal("u3", t.B.Databases[1].Records[0].UserID);
            }
        }

        [Fact]
        public void CreateDatabase()
        {
            using (Terminals t = new Terminals())
            {
                t.Single.CreateDatabase(1, 100, 2, s_fields);
                TerminalStandIn.Database db = t.A.Databases[1];
                Assert.Equal(100, db.PersonNumber);
                Assert.Equal(2, db.FingersPerPerson);
                Assert.Equal("Pin", db.Fields[1].Name);
                Assert.Equal(4, db.Fields[1].Size);
                Assert.False(db.Fields[1].IsPublic);

                // A null field list is accepted, and database 2 is still created.
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.CreateDatabaseCompleted += h, () => t.Single.CreateDatabaseAsync(2, 10, 1, null, null)).Error);
                Assert.True(t.A.Databases.ContainsKey(2));
                // The Multiple form creates database 3 on both terminals; the check is made on B.
                t.AssertBothOk(Await<Multi.CommandCompletedEventArgs>(h => t.Multiple.CreateDatabaseCompleted += h, () => t.Multiple.CreateDatabaseAsync(3, 10, 1, s_fields, null)).Results);
                Assert.True(t.B.Databases.ContainsKey(3));
            }
        }

        [Fact]
        public void EraseAllDatabases()
        {
            using (Terminals t = new Terminals())
            {
                // Each of the three erase forms runs on a freshly rebuilt database, so each
                // assertion proves that form emptied the collection.
                MakeDatabase(t.A);
                t.Single.EraseAllDatabases();
                Assert.Empty(t.A.Databases);
                MakeDatabase(t.A);
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.EraseAllDatabasesCompleted += h, () => t.Single.EraseAllDatabasesAsync(null)).Error);
                Assert.Empty(t.A.Databases);
                MakeDatabase(t.A);
                MakeDatabase(t.B);
                t.AssertBothOk(Await<Multi.CommandCompletedEventArgs>(h => t.Multiple.EraseAllDatabasesCompleted += h, () => t.Multiple.EraseAllDatabasesAsync(null)).Results);
                Assert.Empty(t.A.Databases);
                Assert.Empty(t.B.Databases);
            }
        }

        [Fact]
        public void EraseAllRecords()
        {
            using (Terminals t = new Terminals())
            {
                MakeDatabase(t.A);
                MakeDatabase(t.B);
                t.Single.AddDatabaseRecord(1, new byte[] { 1 }, null, "u1", null);
                t.Single.EraseAllRecords(1);
                Assert.Empty(t.A.Databases[1].Records);
                t.Single.AddDatabaseRecord(1, new byte[] { 1 }, null, "u1", null);
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.EraseAllRecordsCompleted += h, () => t.Single.EraseAllRecordsAsync(1, null)).Error);
                Assert.Empty(t.A.Databases[1].Records);
                // B's record is added through its own Single, because t.Single only reaches A.
                new Single(Address(t.B)).AddDatabaseRecord(1, new byte[] { 1 }, null, "u1", null);
                // Database 1 exists on B because of MakeDatabase(t.B) earlier in this test.
                t.AssertBothOk(Await<Multi.CommandCompletedEventArgs>(h => t.Multiple.EraseAllRecordsCompleted += h, () => t.Multiple.EraseAllRecordsAsync(1, null)).Results);
                Assert.Empty(t.B.Databases[1].Records);
            }
        }

        [Fact]
        public void AddDatabaseRecord()
        {
            using (Terminals t = new Terminals())
            {
                MakeDatabase(t.A);
                MakeDatabase(t.B);
                // The returned value is the slot the record took: the first record in an empty
                // database gets 0.
                Assert.Equal(0, t.Single.AddDatabaseRecord(1, new byte[] { 1, 1 }, new byte[] { 2, 2 }, "u1", new[] { "Ana", "1111" }));
                TerminalStandIn.Record record = t.A.Databases[1].Records[0];
                Assert.Equal(new byte[] { 1, 1 }, record.Template1);
                Assert.Equal(new byte[] { 2, 2 }, record.Template2);
                Assert.Equal(new[] { "Ana", "1111" }, record.Fields);
                // The second record on A gets index 1.
                Assert.Equal(1, Await<Single.AddDatabaseRecordCompletedEventArgs>(h => t.Single.AddDatabaseRecordCompleted += h, () => t.Single.AddDatabaseRecordAsync(1, new byte[] { 3 }, null, "u2", null, null)).UserDatabaseIndex);
                AddDatabaseRecordResult[] results = Await<Multi.AddDatabaseRecordCompletedEventArgs>(h => t.Multiple.AddDatabaseRecordCompleted += h, () => t.Multiple.AddDatabaseRecordAsync(1, new byte[] { 4 }, null, "u3", null, null)).Results;
                t.AssertBothOk(results);
                // A's third record gets index 2, while B, which had no records, gives 0.
                Assert.Equal(new[] { 2, 0 }, results.Select(r => r.UserDatabaseIndex));
            }
        }

        [Fact]
        public void RemoveDatabaseRecordByUserIDAndByIndex()
        {
            using (Terminals t = new Terminals())
            {
                MakeDatabase(t.A);
                MakeDatabase(t.B);
                // These four records take slots 0 to 3 in order, matching their user IDs.
                foreach (string user in new[] { "u0", "u1", "u2", "u3" })
                    t.Single.AddDatabaseRecord(1, new byte[] { 1 }, null, user, null);
                new Single(Address(t.B)).AddDatabaseRecord(1, new byte[] { 1 }, null, "u0", null);
                // The list is fetched once and read after each removal. Removal leaves null in the
                // slot instead of shifting later records, so the remaining records keep their
                // indexes.
                List<TerminalStandIn.Record> records = t.A.Databases[1].Records;

                // With true, the record is chosen by user ID and the index argument 0 is not used;
                // slot 2 (u2) is cleared.
                t.Single.RemoveDatabaseRecord(1, true, "u2", 0);
                Assert.Null(records[2]);
                // With false, the record is chosen by index and the user ID is null; slot 1 is
                // cleared.
                t.Single.RemoveDatabaseRecord(1, false, null, 1);
                Assert.Null(records[1]);
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.RemoveDatabaseRecordCompleted += h, () => t.Single.RemoveDatabaseRecordAsync(1, false, null, 3, null)).Error);
                Assert.Null(records[3]);
                Assert.Equal("u0", records[0].UserID);
                // Removing by user ID "u0" on both terminals clears slot 0 on A and on B.
                t.AssertBothOk(Await<Multi.CommandCompletedEventArgs>(h => t.Multiple.RemoveDatabaseRecordCompleted += h, () => t.Multiple.RemoveDatabaseRecordAsync(1, true, "u0", 0, null)).Results);
                Assert.Null(records[0]);
                Assert.Null(t.B.Databases[1].Records[0]);
            }
        }

        [Fact]
        public void FindUserBase()
        {
            using (Terminals t = new Terminals())
            {
                MakeDatabase(t.A);
                MakeDatabase(t.B);
                t.Single.AddDatabaseRecord(1, new byte[] { 1 }, null, "u0", new[] { "Ana", "1" });
                t.Single.AddDatabaseRecord(1, new byte[] { 2 }, null, "u1", new[] { "Rui", "2" });
                t.Single.AddDatabaseRecord(1, new byte[] { 3 }, null, "u2", new[] { "Ana", "3" });
                new Single(Address(t.B)).AddDatabaseRecord(1, new byte[] { 1 }, null, "u0", new[] { "Ana", "1" });
                int index;
                // Field 0 is Name; only record 1 holds "Rui".
                t.Single.FindUserBase(1, 0, 0, "Rui", out index);
                Assert.Equal(1, index);
                // Records 0 and 2 both hold "Ana". With 1 as the second argument, record 0 is
                // skipped and the search lands on record 2.
                t.Single.FindUserBase(1, 1, 0, "Ana", out index);
                Assert.Equal(2, index);
                // Field 1 is Pin; the value "3" is held only by record 2.
                Assert.Equal(2, Await<Single.FindUserBaseCompletedEventArgs>(h => t.Single.FindUserBaseCompleted += h, () => t.Single.FindUserBaseAsync(1, 0, 1, "3", null)).RecordIndex);
                FindUserBaseResult[] results = Await<Multi.FindUserBaseCompletedEventArgs>(h => t.Multiple.FindUserBaseCompleted += h, () => t.Multiple.FindUserBaseAsync(1, 0, 0, "Ana", null)).Results;
                t.AssertBothOk(results);
                // A's first "Ana" is record 0, and B's only record is also an "Ana" at 0.
                Assert.Equal(new[] { 0, 0 }, results.Select(r => r.RecordIndex));
            }
        }

        [Fact]
        public void Identify()
        {
            using (Terminals t = new Terminals())
            {
                MakeDatabase(t.A);
                MakeDatabase(t.B);
                t.Single.AddDatabaseRecord(1, new byte[] { 1 }, null, "u0", null);
                // Record 1 has two templates; the finger {3} set below matches its second one, not
                // its first.
                t.Single.AddDatabaseRecord(1, new byte[] { 2 }, new byte[] { 3 }, "u1", null);
                new Single(Address(t.B)).AddDatabaseRecord(1, new byte[] { 3 }, null, "b0", null);
                t.A.Finger = new byte[] { 3 };
                t.B.Finger = new byte[] { 3 };
                int index;
                // A's record 0 holds only {1}, so the match is record 1.
                t.Single.Identify(1, 10, 5, out index);
                Assert.Equal(1, index);
                Single.IdentifyCompletedEventArgs single = Await<Single.IdentifyCompletedEventArgs>(h => t.Single.IdentifyCompleted += h, () => t.Single.IdentifyAsync(1, 10, 5, null));
                Assert.Equal(1, single.UserDatabaseIndex);
                Assert.Equal("u1", single.UserID);
                IdentifyResult[] results = Await<Multi.IdentifyCompletedEventArgs>(h => t.Multiple.IdentifyCompleted += h, () => t.Multiple.IdentifyAsync(1, 10, 5, null)).Results;
                t.AssertBothOk(results);
                // B's only record b0 has template {3}, so each terminal reports its own user.
                Assert.Equal(new[] { "u1", "b0" }, results.Select(r => r.UserID));

                // A finger that matches no template on A makes the blocking form throw a request
                // status exception.
                t.A.Finger = new byte[] { 9 };
                Assert.Throws<MorphoAccessRequestStatusException>(() => t.Single.Identify(1, 10, 5, out index));
            }
        }

        [Fact]
        public void GetVersion()
        {
            using (Terminals t = new Terminals())
            {
                // Only B's version is changed; A keeps its "1.0", which is what the single
                // communicator reports.
                t.B.SoftwareVersion = "2.5";
                Assert.Equal("MorphoAccess stand-in", t.Single.GetVersion().ProductName);
                Assert.Equal("1.0", Await<Single.GetVersionCompletedEventArgs>(h => t.Single.GetVersionCompleted += h, () => t.Single.GetVersionAsync(null)).Version.SoftwareVersion);
                GetVersionResult[] results = Await<Multi.GetVersionCompletedEventArgs>(h => t.Multiple.GetVersionCompleted += h, () => t.Multiple.GetVersionAsync(null)).Results;
                t.AssertBothOk(results);
                Assert.Equal(new[] { "1.0", "2.5" }, results.Select(r => r.Version.SoftwareVersion));
            }
        }

        [Fact]
        public void GetPublicFields()
        {
            using (Terminals t = new Terminals())
            {
                MakeDatabase(t.A);
                MakeDatabase(t.B);
                t.Single.AddDatabaseRecord(1, new byte[] { 1 }, null, "u0", new[] { "Ana", "1" });
                t.Single.AddDatabaseRecord(1, new byte[] { 2 }, null, "u1", new[] { "Rui", "2" });
                // Slot 0 is left empty by this removal.
                t.Single.RemoveDatabaseRecord(1, true, "u0", 0);
                // The freed slot 0 is not reused: u2 gets index 2, as the check on
                // UserDatabaseIndex shows.
                t.Single.AddDatabaseRecord(1, new byte[] { 3 }, null, "u2", new[] { "Eva", "3" });
                FieldContent[] fields = t.Single.GetPublicFields(1, 0);
                // The empty slot is skipped, so the listing has only indexes 1 and 2.
                Assert.Equal(new[] { 1, 2 }, fields.Select(f => f.UserDatabaseIndex));
                Assert.Equal(new[] { "Rui", "Eva" }, fields.Select(f => f.Content));
                Assert.Equal(2, Await<Single.GetPublicFieldsCompletedEventArgs>(h => t.Single.GetPublicFieldsCompleted += h, () => t.Single.GetPublicFieldsAsync(1, 0, null)).Fields.Length);
                GetPublicFieldsResult[] results = Await<Multi.GetPublicFieldsCompletedEventArgs>(h => t.Multiple.GetPublicFieldsCompleted += h, () => t.Multiple.GetPublicFieldsAsync(1, 0, null)).Results;
                t.AssertBothOk(results);
                // B's database 1 has no records, so its list of fields is empty, not an error.
                Assert.Empty(results[1].Fields);
                // The private field is not listed.
                Assert.Throws<MorphoAccessRequestStatusException>(() => t.Single.GetPublicFields(1, 1));
            }
        }

        [Fact]
        public void SetContactlessKeys()
        {
            using (Terminals t = new Terminals())
            {
                // Twelve key bytes valued 1 to 12 are written to slots 3, 4 and 5 in turn, one for
                // each form.
                byte[] keys = Enumerable.Range(1, 12).Select(i => (byte)i).ToArray();
                t.Single.SetContactlessKeys(3, keys);
                Assert.Equal(keys, t.A.ContactlessKeys[3]);
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.SetContactlessKeysCompleted += h, () => t.Single.SetContactlessKeysAsync(4, keys, null)).Error);
                Assert.Equal(keys, t.A.ContactlessKeys[4]);
                t.AssertBothOk(Await<Multi.CommandCompletedEventArgs>(h => t.Multiple.SetContactlessKeysCompleted += h, () => t.Multiple.SetContactlessKeysAsync(5, keys, null)).Results);
                Assert.Equal(keys, t.B.ContactlessKeys[5]);
            }
        }

        [Fact]
        public void ContactlessReadSerialNumberAndDataBlocks()
        {
            using (Terminals t = new Terminals())
            {
                t.A.CardSerialNumber = "04A1B2C3";
                t.B.CardSerialNumber = "04FFFFFF";
                // Each card byte is set to its own offset, so the bytes read back show exactly
                // where they came from.
                for (int i = 0; i < t.A.CardData.Length; i++)
                    t.A.CardData[i] = (byte)i;
                byte[] data;
                string serial;
                t.Single.ContactlessRead(ContactlessReadAction.ReadSerialNumber, 0, 0, ContactlessReadKey.None, 0, out data, out serial);
                Assert.Equal("04A1B2C3", serial);
                t.Single.ContactlessRead(ContactlessReadAction.ReadDataCard, 2, 2, ContactlessReadKey.A, 0, out data, out serial);
                Assert.Equal(Enumerable.Range(16, 32).Select(i => (byte)i), data);
                Single.ContactlessReadCompletedEventArgs single = Await<Single.ContactlessReadCompletedEventArgs>(h => t.Single.ContactlessReadCompleted += h, () => t.Single.ContactlessReadAsync(ContactlessReadAction.ReadDataCardTimeout, 1, 1, ContactlessReadKey.B, 5, null));
                Assert.Equal(Enumerable.Range(0, 16).Select(i => (byte)i), single.CardData);
                ContactlessReadResult[] results = Await<Multi.ContactlessReadCompletedEventArgs>(h => t.Multiple.ContactlessReadCompleted += h, () => t.Multiple.ContactlessReadAsync(ContactlessReadAction.ReadSerialNumberTimeout, 0, 0, ContactlessReadKey.None, 5, null)).Results;
                t.AssertBothOk(results);
                Assert.Equal(new[] { "04A1B2C3", "04FFFFFF" }, results.Select(r => r.SerialNumber));

                // A null serial number makes A report no card. The exception message is that
                // status's text.
                t.A.CardSerialNumber = null;
                MorphoAccessRequestStatusException noCard = Assert.Throws<MorphoAccessRequestStatusException>(() => t.Single.ContactlessRead(ContactlessReadAction.ReadSerialNumber, 0, 0, ContactlessReadKey.None, 0, out data, out serial));
                Assert.Equal("No card present", noCard.Message);
            }
        }

        /// <summary>
        /// Adds one log line for user, with function key F2 and a time whose minute is the given
        /// value, so lines can be told apart.
        /// </summary>
        private static void ClockIn(TerminalStandIn terminal, string user, int minute)
        {
            TerminalStandIn.LogLine line = new TerminalStandIn.LogLine();
            line.UserId = user;
            line.Time = new DateTime(2026, 12, 15, 8, minute, 30);
            line.FunctionKey = FunctionKey.F2;
            terminal.Log.Add(line);
        }

        [Fact]
        public void GetLogStatus()
        {
            using (Terminals t = new Terminals())
            {
                ClockIn(t.A, "u1", 0);
                ClockIn(t.A, "u2", 1);
                LogStatus status = t.Single.GetLogStatus();
                Assert.True(status.LogEnabled);
                Assert.False(status.IsCorrupted);
                Assert.Equal(2, status.CurrentLine);
                Assert.Equal(TerminalStandIn.LineSize, status.LineSize);
                Assert.Equal(TerminalStandIn.MaxLogLines, status.MaxNumberOfLines);
                Assert.Equal(2, Await<Single.GetLogStatusCompletedEventArgs>(h => t.Single.GetLogStatusCompleted += h, () => t.Single.GetLogStatusAsync(null)).LogStatus.CurrentLine);
            }
        }

        [Fact]
        public void GetLog()
        {
            using (Terminals t = new Terminals())
            {
                ClockIn(t.A, "u1", 0);
                ClockIn(t.A, "u2", 1);
                ClockIn(t.A, "u3", 2);
                t.A.Log[1].ActionType = ActionType.AuthWithDb;
                t.A.Log[1].Result = OperationResult.Failure;
                // Three lines counted back from the current line, three lines long, cover the
                // whole log, oldest first.
                LogEntry[] entries = t.Single.GetLog(3, 3);
                Assert.Equal(new[] { "u1", "u2", "u3" }, entries.Select(e => e.UserId));
                IdentificationRecord first = Assert.IsType<IdentificationRecord>(entries[0]);
                Assert.Equal(new DateTime(2026, 12, 15, 8, 0, 30), first.DateTime);
                Assert.Equal(FunctionKey.F2, first.FunctionKey);
                Assert.Equal(OperationResult.Success, first.OperationResult);
                AuthenticationRecord second = Assert.IsType<AuthenticationRecord>(entries[1]);
                Assert.Equal(OperationResult.Failure, second.OperationResult);
                // Two lines back from the current one, one line.
                LogEntry[] some = Await<Single.GetLogCompletedEventArgs>(h => t.Single.GetLogCompleted += h, () => t.Single.GetLogAsync(2, 1, null)).LogEntries;
                Assert.Equal("u2", Assert.Single(some).UserId);
            }
        }

        [Fact]
        public void EraseLog()
        {
            using (Terminals t = new Terminals())
            {
                ClockIn(t.A, "u1", 0);
                // Each form is checked after adding a fresh line, so an empty log proves that form
                // erased it.
                t.Single.EraseLog();
                Assert.Empty(t.A.Log);
                ClockIn(t.A, "u1", 0);
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.EraseLogCompleted += h, () => t.Single.EraseLogAsync(null)).Error);
                Assert.Empty(t.A.Log);
            }
        }

        [Fact]
        public void SetDistantSession()
        {
            using (Terminals t = new Terminals())
            {
                // A's session mode follows each call: Open from the blocking form, then Closed
                // from the Async form.
                t.Single.SetDistantSession(DistantSessionMode.Open);
                Assert.Equal(DistantSessionMode.Open, t.A.SessionMode);
                Assert.Null(Await<AsyncCompletedEventArgs>(h => t.Single.SetDistantSessionCompleted += h, () => t.Single.SetDistantSessionAsync(DistantSessionMode.Closed, null)).Error);
                Assert.Equal(DistantSessionMode.Closed, t.A.SessionMode);
            }
        }
    }
}
