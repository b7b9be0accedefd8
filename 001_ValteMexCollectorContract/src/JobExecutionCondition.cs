using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace ValteMex.Collector.Contract
{
	/// <summary>
	/// Asks scheduler for specific job - using given condition type, if job is found, it is removed from shceduler. 
	/// </summary>
	[Serializable]
	[DataContract(Name = "JobExecutionCondition", Namespace = "http://schemas.valtemex.com/2009/07/Poller")]
	[KnownType(typeof(PollerJobType))]
	[KnownType(typeof(PollingDescription))]
	public class JobExecutionCondition
	{
		/// <summary>
		/// Keys are JobConditionField values cast to int; one value per field, a later Add replaces
		/// the earlier.
		/// </summary>
		[DataMember]
		Dictionary<int, object> conditions = new Dictionary<int,object>();

		/// <summary>
		/// Empty object can be use as a condition to execute jobs even if there is no specific condition. 
		/// Disadvantage of this approach is - the scheduler will be blocked during the full scan of jobs.
		/// </summary>
		public JobExecutionCondition() {}

		/// <summary>
		/// create a copy of given condition
		/// </summary>
		/// <param name="copy"></param>
		internal JobExecutionCondition(JobExecutionCondition copy)
		{
			// Copies the entries but shares the value objects.
			conditions = new Dictionary<int, object>(copy.conditions);
		}

		/// <summary>
		/// Add a condition to this object
		/// </summary>
		/// <param name="type">Type of field you want to add</param>
		/// <param name="data">Value of the field</param>
		public void Add(JobConditionField type, object data)
		{
			conditions[(int)type] = data;
		}

		/// <summary>
		/// Missing fields yield the type's default, e.g. false, TimeSpan.Zero or null, so an unset
		/// field can't be told from a set default.
		/// </summary>
		internal T Get<T>(JobConditionField type)
		{
            if(conditions.ContainsKey((int)type))
            {
                // Throws InvalidCastException if the stored value is of another type.
                return (T)conditions[(int)type];
            }

		    return default(T);
		}

		/// <summary>
		/// Gets or sets the tag condition.
		/// </summary>
		/// <value>The tag of jobs to execute</value>
		public string Tag
		{
			get { return Get<string>(JobConditionField.Tag); }
			set { Add(JobConditionField.Tag, value); }
		}

		/// <summary>
		/// Gets or sets the polling plan ID to execute
		/// </summary>
		public string PollingPlanID
		{
			get { return Get<string>(JobConditionField.PollingPlanID); }
			set { Add(JobConditionField.PollingPlanID, value); }
		}

        /// <summary>
        /// Gets or sets the description ID to execute
        /// </summary>
        public string DescriptionID
        {
            get { return Get<string>(JobConditionField.DescriptionID); }
            set { Add(JobConditionField.DescriptionID, value); }
        }

        /// <summary>
        /// Gets or sets the polling description to execute
        /// </summary>
        public PollingDescription PollingDescription
        {
            get { return Get<PollingDescription>(JobConditionField.PollingDescription); }
            set { Add(JobConditionField.PollingDescription, value); }
        }	
		
		/// <summary>
		/// Gets or sets the entity ID to execute
		/// </summary>
		public string EntityIdentifier
		{
			get { return Get<string>(JobConditionField.EntityIdentifier); }
			set { Add(JobConditionField.EntityIdentifier, value); }
		}

		/// <summary>
		/// Gets or sets the type of pooling plan to execute
		/// </summary>
		public string JobKey
		{
			get { return Get<string>(JobConditionField.JobKey); }
			set { Add(JobConditionField.JobKey, value); }
		}

		/// <summary>
		/// Gets or sets if we are to execute some of the historic jobs. The real condition depends on polling job type. For example for polling job type synchronous polling it will return jobs which result is up to X seconds in past.
		/// </summary>
		public PollerJobType JobType
		{
			get { return Get<PollerJobType>(JobConditionField.JobType); }
			set { Add(JobConditionField.JobType, value); }
		}

		/// <summary>
		/// Used only in combination with <code>Historic</code> condition. Will tell the delta in time back for previous job to be eligible 
		/// </summary>
		public TimeSpan DeltaExecution
		{
			get { return Get<TimeSpan>(JobConditionField.DeltaExecution); }
			set { Add(JobConditionField.DeltaExecution, value); }
		}

        /// <summary>
        /// Gets or sets if existing jobs on the queue and/or in execution should be included when forcing jobs for executions.
        /// </summary>
        public bool WorkWithExistingJobs
        {
            get { return Get<bool>(JobConditionField.WorkWithExistingJobs); }
            set { Add(JobConditionField.WorkWithExistingJobs, value); }
        }

		public override string ToString()
		{
			// Formats as "Field:value, Field:value"; an empty condition set gives an empty string.
			return string.Join(", ", conditions.Select(n => string.Join(":", new object[]{(JobConditionField)n.Key, n.Value})));
		}
	}
}
