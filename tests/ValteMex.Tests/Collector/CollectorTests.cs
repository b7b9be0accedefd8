/*
 * Exercises the collector contract types through small fakes declared inside the test class. App
 * raises Startup and Shutdown from Start and Stop, which is how a Provider initialized with it is
 * started, stopped and cancelled. Consumer records what a provider delivers and can run an action
 * after each delivery, and Plan yields one polling description per engine and records commit keys.
 * DataContractRoundTrip writes a value and reads it back, so the tests can check which fields of
 * entities, jobs and conditions survive the data-contract format. The other tests build
 * PropertyBag, Entity, PollingDescription and ItemCommittedArgs values directly and assert on
 * their results.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using ValteMex.Collector.Contract;
using ValteMex.Collector.Contract.PollingTags;
using ValteMex.JobEngine.Security;
using Xunit;

namespace ValteMex.Tests.Collector
{
	/// <summary>
	/// A custom value for bags: C2 reads it back as PolledCounter after the XML round trip, while
	/// an unmarked int array is rejected by the serializer in the next test.
	/// </summary>
	[Serializable, PropertyBagMember]
	public class PolledCounter
	{
		public string Name { get; set; }
		public long Value { get; set; }
	}

	public class CollectorTests
	{
		/// <summary>
		/// Setting is fixed and Host is null; Start and Stop only raise the events that drive a
		/// provider initialized with this app.
		/// </summary>
		private class App : ICollectorApp
		{
			public CollectorAppSetting Setting => CollectorAppSetting.AllInOne;
			public IHostServiceProvider Host => null;
			public event EventHandler<EventArgs> Shutdown;
			public event EventHandler<EventArgs> Startup;
			public void Start() => Startup?.Invoke(this, EventArgs.Empty);
			public void Stop() => Shutdown?.Invoke(this, EventArgs.Empty);
		}

		/// <summary>
		/// Records each Start and Stop so C1 can check that one Startup and one Shutdown reach
		/// them; Push hands a bag to the protected DataReady.
		/// </summary>
		private class Provider : BaseResultProvider
		{
			public readonly List<string> Calls = new List<string>();
			public override void Start() => Calls.Add("start");
			public override void Stop() => Calls.Add("stop");
			public void Push(PropertyBag bag) => DataReady(bag);
		}

		private class Consumer : IResultConsumer
		{
			public readonly List<PropertyBag> Received = new List<PropertyBag>();
			/// <summary>
			/// Runs after the bag is recorded, letting a test change subscriptions while a delivery
			/// is in progress.
			/// </summary>
			public Action Then;
			public void OnProcessData(PropertyBag result) { Received.Add(result); Then?.Invoke(); }
		}

		private class Plan : PollingPlan
		{
			public readonly List<object> Committed = new List<object>();
			/// <summary>
			/// Yields one description whose ID is "d" plus the engine ID, so engine 3 gives "d3",
			/// with Data taken from the base PollingContext.
			/// </summary>
			public override IEnumerable<PollingDescription> PollingDescriptions(IPollingEngine engine)
			{
				yield return new PollingDescription { DescriptionID = "d" + engine.ID, Entities = new[] { 1, 2 }, Data = PollingContext(engine) };
			}
			public override void UpdatePolling(IUpdatePollingContext context) { }
			public override IEnumerable<IDataProcessingStage> PipelineStages(IPollerJobInfo jobInfo) => new IDataProcessingStage[0];
			/// <summary>
			/// Records only the key; C5 calls the three-argument overload and expects the key here,
			/// so that overload has to reach this override.
			/// </summary>
			public override void CommitResultToDatabase(object key, IEnumerable<PropertyBag> bags) => Committed.Add(key);
		}

		internal static T DataContractRoundTrip<T>(T value)
		{
			var serializer = new DataContractSerializer(typeof(T));
			using (var stream = new MemoryStream())
			{
				serializer.WriteObject(stream, value);
				// Rewinds the stream; without it ReadObject would start at the end of what was
				// just written and fail.
				stream.Position = 0;
				return (T)serializer.ReadObject(stream);
			}
		}

		[Fact]
		public void C1_ResultProviderDeliversToSubscribersBetweenStartupAndShutdown()
		{
			var app = new App();
			var provider = new Provider();
			provider.Initialize(app);
			app.Start();
			Assert.False(provider.Cancel.IsCancellationRequested);
			var first = new Consumer();
			var second = new Consumer();
			// Only the first subscription is kept for disposal; second is subscribed twice, yet
			// its received list holds each status once, so a duplicate subscription does not
			// double delivery.
			var unsubscribe = provider.Subscribe(first);
			provider.Subscribe(second);
			provider.Subscribe(second);
			provider.Push(new PropertyBag { ["Status"] = 1 });
			unsubscribe.Dispose();
			provider.Push(new PropertyBag { ["Status"] = 2 });
			var once = new Consumer();
			var onceSubscription = provider.Subscribe(once);
			// While status 3 is delivered, once disposes its own subscription and subscribes first
			// again; the asserts show these changes only take effect from the next push.
			once.Then = () => { onceSubscription.Dispose(); provider.Subscribe(first); };
			provider.Push(new PropertyBag { ["Status"] = 3 });
			provider.Push(new PropertyBag { ["Status"] = 4 });
			app.Stop();
			// Trace: 1 goes to first and second; 2 to second only, as first has unsubscribed; 3 to
			// second and once; 4 to second and the re-subscribed first, not to once.
			Assert.Equal(new[] { 3 }, once.Received.Select(b => (int)b["Status"]));
			Assert.Equal(new[] { 1, 4 }, first.Received.Select(b => (int)b["Status"]));
			Assert.Equal(new[] { 1, 2, 3, 4 }, second.Received.Select(b => (int)b["Status"]));
			Assert.Equal(new[] { "start", "stop" }, provider.Calls);
			// Stop on the app cancels the provider's token, and a later Start gives a token that
			// is not cancelled.
			Assert.True(provider.Cancel.IsCancellationRequested);
			app.Start();
			Assert.False(provider.Cancel.IsCancellationRequested);
			Assert.Throws<ArgumentNullException>(() => provider.Initialize(null));
		}

		[Fact]
		public void C2_PropertyBagXmlRoundTripCloneAndDataChanges()
		{
			var bag = new PropertyBag { ["PollingPlanID"] = "plan", ["Counter"] = new PolledCounter { Name = "ifInOctets", Value = 42 }, ["Names"] = new[] { "a", "b" } };
			var serializer = new XmlSerializer(typeof(PropertyBag));
			var text = new StringWriter();
			serializer.Serialize(text, bag);
			var read = (PropertyBag)serializer.Deserialize(new StringReader(text.ToString()));
			Assert.Equal("plan", read["PollingPlanID"]);
			Assert.Equal(42, read.GetValue<PolledCounter>("Counter").Value);
			Assert.Equal(new[] { "a", "b" }, read["Names"]);

			// Clone copies values rather than sharing them: the counter in the clone is a
			// different object with the same name.
			var clone = bag.Clone();
			Assert.NotSame(bag["Counter"], clone["Counter"]);
			Assert.Equal("ifInOctets", clone.GetValue<PolledCounter>("Counter").Name);

			var data = new DataSet();
			var table = data.Tables.Add("T");
			table.Columns.Add("X", typeof(int));
			table.Rows.Add(1);
			// The first call records row 1 and leaves the DataSet without pending changes; the
			// second records row 2; the third adds nothing, so DataChanges holds 1 and 2 once
			// each.
			bag.RecordDataChanges(data);
			Assert.False(data.HasChanges());
			table.Rows.Add(2);
			bag.RecordDataChanges(data);
			bag.RecordDataChanges(data);
			Assert.Equal(new[] { 1, 2 }, bag.DataChanges.Tables["T"].Rows.Cast<DataRow>().Select(r => (int)r["X"]));
		}

		[Fact]
		public void PropertyBagRejectsUnregisteredBlackListedAndUnserializableValues()
		{
			var serializer = new XmlSerializer(typeof(PropertyBag));
			// An int array is not accepted for serialization, unlike the string array in C2;
			// Process is refused as a type, and cloning a bag that holds a Consumer throws
			// SerializationException.
			Assert.Throws<InvalidOperationException>(() => serializer.Serialize(new StringWriter(), new PropertyBag { ["Ports"] = new[] { 161, 162 } }));
			Assert.Throws<SerializationException>(() => PropertyBag.AddTypeForSerialization(typeof(System.Diagnostics.Process)));
			Assert.Throws<SerializationException>(() => new PropertyBag { ["Lock"] = new Consumer() }.Clone());
			// TryGetValueIfKeyMissing answers for absent keys: a key starting with x yields its
			// length, so "xyz" reads as 3, and every other key is reported as not found.
			var lazy = new PropertyBag { TryGetValueIfKeyMissing = (PropertyBag b, string k, out object r) => { r = k.Length; return k.StartsWith("x"); } };
			Assert.Equal(3, lazy["xyz"]);
			Assert.True(lazy.ContainsKey("xa"));
			// Values from the delegate are not stored, so the bag enumerates as empty; for "y"
			// TryGet gives null while the indexer throws KeyNotFoundException.
			Assert.Empty(lazy);
			Assert.Null(lazy.TryGet<string>("y"));
			Assert.Throws<KeyNotFoundException>(() => lazy["y"]);
		}

		[Fact]
		public void C3_EntityChangesAreResolvedAndPublishedInBulk()
		{
			var entity = new Entity { Id = 5, NetObjectType = "N" };
			entity.SetPropertyValue("Status", 1);
			entity.SetPropertyValue("Licensed", true);
			var quiet = new Entity { Id = 6, NetObjectType = "N" };
			var published = new List<EventEntityChangedArgs>();
			// The dirty entity is published with SyncReason.Processing and only Status among its
			// changes, though Licensed was set too; the unchanged one keeps the Periodical reason
			// passed in.
			BulkEntityChangeProcessor.ProcessEntitiesChanges(SyncReason.Periodical, "poll", new[] { entity, quiet }, published.AddRange);
			Assert.False(entity.IsDirty);
			Assert.Equal(2, published.Count);
			Assert.Equal(SyncReason.Processing, published[0].SyncReason);
			Assert.Equal(new[] { "Status" }, published[0].ChangeProperties.Keys);
			Assert.Same(quiet, published[1].Entity);
			Assert.Equal(SyncReason.Periodical, published[1].SyncReason);

			// Setting the value already held leaves the entity clean; a new value dirties it and
			// keeps 1 as the previous value.
			entity.SetPropertyValue("Status", 1);
			Assert.False(entity.IsDirty);
			entity.SetPropertyValue("Status", 2);
			Assert.True(entity.IsDirty);
			Assert.Equal(1, entity.GetProperties().Single(p => p.Name == "Status").PreviousValue);
			// ResolveChanges returns true only while changes are pending, so a second call right
			// after gives false.
			Assert.True(entity.ResolveChanges("set"));
			Assert.False(entity.ResolveChanges("set"));
			entity.SetPropertyValue("Status", 3);
			// The new Status and the removal of Gone are pending together, and one resolve clears
			// the entity.
			entity.SetPropertyValue("Gone", 1);
			Assert.True(entity.RemoveProperty("Gone"));
			Assert.True(entity.ResolveChanges("remove"));
			Assert.False(entity.IsDirty);
			// An empty source name is rejected with ArgumentNullException, and reading an absent
			// property throws instead of giving a default.
			Assert.Throws<ArgumentNullException>(() => BulkEntityChangeProcessor.CollectEntityChanges(SyncReason.Periodical, "", entity));
			Assert.Throws<ArgumentOutOfRangeException>(() => entity.GetPropertyValue<int>("Missing"));
		}

		[Fact]
		public void C3_EntityCloneAndSerializationKeepPropertiesAndLicensing()
		{
			var parent = new Entity { Id = 1, NetObjectType = "N" };
			parent.SetPropertyValue("Caption", "core");
			// The child names the parent as "N:1", the NetObjectType:Id form that EntityIdentifier
			// gives, and waits for Caption from it.
			var entity = new Entity { Id = 7, NetObjectType = "I", ParentEntityIdentifier = "N:1" };
			entity.SetPropertyValue("Status", 3);
			entity.LicensingStatus = LicensingStatus.FreeIcmp;
			entity.UnlicensedPollingTags.Add(PollingTag.FreeIcmp);
			entity.PendingPropertiesFromParent.Add("Caption");

			var received = DataContractRoundTrip(entity);
			Assert.Equal(3, received.GetPropertyValue<int>("Status"));
			Assert.Equal(3, entity.GetPropertyValue<int>("Status"));

			// Serializes an entity to XML text, so a copy can be compared with the original as a
			// whole.
			string Sent(Entity e)
			{
				var text = new StringWriter();
				using (var writer = System.Xml.XmlWriter.Create(text)) new DataContractSerializer(typeof(Entity)).WriteObject(writer, e);
				return text.ToString();
			}
			// A clone and a deserialized copy must both match the original: same XML, identifier
			// "I:7", licensing data, and still dirty because the Status change was never resolved.
			foreach (var copy in new[] { entity.Clone(), received })
			{
				Assert.Equal(Sent(entity), Sent(copy));
				Assert.Equal("I:7", copy.EntityIdentifier);
				Assert.Equal(LicensingStatus.FreeIcmp, copy.LicensingStatus);
				Assert.Equal(PollingTag.FreeIcmp, Assert.Single(copy.UnlicensedPollingTags));
				Assert.True(copy.IsDirty);
				// Takes Caption from the parent and empties the pending list.
				copy.AssignPendingPropertiesFromParent(parent);
				Assert.Equal("core", copy.GetPropertyValue<string>("Caption"));
				Assert.Empty(copy.PendingPropertiesFromParent);
			}
		}

		[Fact]
		public void C4_PollerJobRoundTripAndJobExecutionCondition()
		{
			var description = new JobDescription
			{
				TypeName = "Jobs.Poll, Jobs", JobCredential = "cred-7", Credential = new CredentialBase { Data = "<snmp/>" },
				TargetNode = new HostAddress("10.0.0.1", AddressType.IPV4), ResultTTL = TimeSpan.FromMinutes(10), Priority = JobPriority.Normal
			};
			// The arguments are the description, a 5 minute frequency, a 3 second initial wait and
			// the context "11,12"; all of them come back after the round trip.
			var job = DataContractRoundTrip(new PollerJob(description, TimeSpan.FromMinutes(5), TimeSpan.FromSeconds(3), "11,12") { PollingPlanType = "NODE" });
			Assert.Equal(TimeSpan.FromMinutes(5), job.Frequency);
			Assert.Equal(TimeSpan.FromSeconds(3), job.InitialWait);
			Assert.Equal("11,12", job.Context);
			Assert.Equal("NODE", job.PollingPlanType);
			Assert.Equal("cred-7", job.JobDescription.JobCredential);
			Assert.Equal("<snmp/>", job.JobDescription.Credential.Data);
			Assert.Equal("10.0.0.1", job.JobDescription.TargetNode.Address);
			Assert.Equal(JobPriority.Normal, job.JobDescription.Priority);
			// JobWeight was never set, so 1 is what arrives for an unset weight.
			Assert.Equal(1f, job.JobDescription.JobWeight);

			var all = new JobExecutionCondition();
			// A new condition prints as an empty string, so ToString leaves out fields that are
			// not set.
			Assert.Equal("", all.ToString());
			Assert.Null(all.Tag);
			Assert.False(all.WorkWithExistingJobs);
			var condition = new JobExecutionCondition { Tag = "old", EntityIdentifier = "N:1", DeltaExecution = TimeSpan.FromSeconds(30) };
			condition.Tag = "new";
			condition.PollingDescription = new PollingDescription { DescriptionID = "d1", Entities = new[] { 1 } };
			var sent = DataContractRoundTrip(condition);
			Assert.Equal("new", sent.Tag);
			Assert.Equal("N:1", sent.EntityIdentifier);
			Assert.Equal(TimeSpan.FromSeconds(30), sent.DeltaExecution);
			// The description read back equals the sent one, so PollingDescription compares by
			// value.
			Assert.Equal(condition.PollingDescription, sent.PollingDescription);
			Assert.Equal("Tag:new, EntityIdentifier:N:1, DeltaExecution:00:00:30, PollingDescription:d1/1:", condition.ToString());
		}

		[Fact]
		public void C5_PollingPlanGivesEmptyContextsAndCommitsThroughEitherOverload()
		{
			var plan = new Plan();
			var engine = new PollingEngine(3, "poller", "127.0.0.1");
			var description = plan.PollingDescriptions(engine).Single();
			// The base PollingContext returns the shared DataContext.Empty instance, whose Data is
			// null.
			Assert.Same(DataContext.Empty, description.Data);
			Assert.NotNull(plan.DataProcessingContext(engine));
			Assert.Null(DataContext.Empty.Data);
			Assert.NotNull(PollingDescription.Empty);
			// A fresh DataContext compares equal to DataContext.Empty here; the unequal
			// description differs both in entity order and in having no Data.
			Assert.Equal(new PollingDescription { DescriptionID = "d3", Entities = new[] { 1, 2 }, Data = new DataContext() }, description);
			Assert.NotEqual(new PollingDescription { DescriptionID = "d3", Entities = new[] { 2, 1 } }, description);
			// The two descriptions are equal and hash alike, so the set keeps one.
			var polled = new HashSet<PollingDescription> { description, new PollingDescription { DescriptionID = "d3", Entities = new[] { 1, 2 }, Data = DataContext.Empty } };
			Assert.Single(polled);
			Assert.Contains(new PollingDescription { DescriptionID = "d3", Entities = new[] { 1, 2 }, Data = DataContext.Empty }, polled);
			// A second PollingProperty with the same type and name hits the same dictionary entry
			// and overwrites it.
			var properties = new Dictionary<PollingProperty, int> { [new PollingProperty("N", "Status")] = 1 };
			properties[new PollingProperty("N", "Status")] = 2;
			Assert.Equal(2, Assert.Single(properties).Value);
			Assert.True(properties.ContainsKey(new PollingProperty("N", "Status")));
			plan.CommitResultToDatabase("key", new PropertyBag[0], null);
			Assert.Equal(new object[] { "key" }, plan.Committed);
			Assert.Throws<ArgumentNullException>(() => new PollingEngine(1, "", "127.0.0.1"));
		}

		[Fact]
		public void C6_SettingsDefaultWithoutRegistryKeyAndServiceAddresses()
		{
			// The absent registry key is a precondition; if it existed, the values below need not
			// be the defaults.
			Assert.Null(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ValteMex\Orion\Collector"));
			Assert.True(Settings.IsCentralServer);
			Assert.True(Settings.UseGlobalAssemblyResolver);
			Assert.True(Settings.HasDatabaseAccess);
			Assert.Equal("net.tcp://localhost:17777/valtemex/collector/pollingcontrollerservice", CollectorWcfSettings.GetPollingControllerAddress().ToString());
			Assert.Equal("net.tcp://localhost:17777/valtemex/collector/remotedataprocessor", CollectorWcfSettings.GetRemoteDataProcessorAddress().ToString());
		}

		[Fact]
		public void C7_ItemCommittedArgsClonesRequestedPropertiesLazily()
		{
			var counter = new PolledCounter { Name = "c", Value = 1 };
			// own carries its own plan and description IDs, Counter and Status; plain has only
			// Status.
			var own = new PropertyBag { ["PollingPlanID"] = "own", ["DescriptionID"] = "d", ["Counter"] = counter, ["Status"] = 1 };
			var plain = new PropertyBag { ["Status"] = 2 };
			var args = new ItemCommittedArgs("event", new[] { own, plain });
			// The duplicate name causes no error; each bag keeps its own PollingPlanID or gets the
			// event name, keeps DescriptionID, drops the unrequested Status and reads null for a
			// missing Counter.
			var bags = args.Bags(() => new[] { "Counter", "Counter" });
			Assert.Equal(new[] { "own", "event" }, bags.Select(b => b["PollingPlanID"]));
			Assert.Equal("d", bags[0]["DescriptionID"]);
			Assert.False(bags[0].ContainsKey("Status"));
			Assert.NotSame(counter, bags[0]["Counter"]);
			Assert.Null(bags[1]["Counter"]);
			// Changing the original counter after the first call does not reach the later bags,
			// which still read 1.
			counter.Value = 5;
			var all = args.Bags();
			Assert.False(bags[0].ContainsKey("Status"));
			Assert.Equal(1, all[0].GetValue<PolledCounter>("Counter").Value);
			Assert.Equal(new object[] { 1, 2 }, all.Select(b => b["Status"]));
			// Editing a returned bag does not change what the next call returns; a whitespace-only
			// name is rejected below.
			all[0]["Status"] = 9;
			Assert.Equal(new object[] { 1, 2 }, args.Bags().Select(b => b["Status"]));
			Assert.Throws<ArgumentNullException>(() => new ItemCommittedArgs(" ", new PropertyBag[0]));
		}
	}
}
