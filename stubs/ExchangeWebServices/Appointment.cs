// Stand-in for the Microsoft EWS managed client (Microsoft.Exchange.WebServices): appointments, tasks and
// their recurrence patterns as the Exchange connector (089) reads and writes them.
using System;
using System.Collections.Generic;

namespace Microsoft.Exchange.WebServices.Data
{
	public enum DayOfTheWeek { Sunday, Monday, Tuesday, Wednesday, Thursday, Friday, Saturday, Day, Weekday, WeekendDay }
	public enum DayOfTheWeekIndex { First, Second, Third, Fourth, Last }
	public enum TaskStatus { NotStarted, InProgress, Completed, WaitingOnOthers, Deferred }
	public enum Month { January = 1, February, March, April, May, June, July, August, September, October, November, December }

	[Serializable] public abstract class Recurrence
	{
		protected Recurrence(DateTime startDate) { StartDate = startDate; }
		public DateTime StartDate { get; set; }
		/// <summary>
		/// Unlike EWS, where setting NumberOfOccurrences or EndDate clears the other and a count
		/// below 1 throws, this stub keeps both values as set and checks no range.
		/// </summary>
		public int? NumberOfOccurrences { get; set; }
		public DateTime? EndDate { get; set; }
		public bool HasEnd { get { return NumberOfOccurrences.HasValue || EndDate.HasValue; } }
		public void NeverEnds() { NumberOfOccurrences = null; EndDate = null; }

		[Serializable] public abstract class IntervalPattern : Recurrence
		{
			protected IntervalPattern(DateTime startDate, int interval) : base(startDate) { Interval = interval; }
			/// <summary>
			/// Any value is kept here, while EWS throws for an interval below 1.
			/// </summary>
			public int Interval { get; set; }
		}

		[Serializable] public class DailyPattern : IntervalPattern
		{
			public DailyPattern(DateTime startDate, int interval) : base(startDate, interval) { }
		}

		[Serializable] public class WeeklyPattern : IntervalPattern
		{
			public WeeklyPattern(DateTime startDate, int interval, params DayOfTheWeek[] daysOfTheWeek) : base(startDate, interval) { DaysOfTheWeek = new List<DayOfTheWeek>(daysOfTheWeek); }
			public List<DayOfTheWeek> DaysOfTheWeek { get; }
		}

		[Serializable] public class MonthlyPattern : IntervalPattern
		{
			public MonthlyPattern(DateTime startDate, int interval, int dayOfMonth) : base(startDate, interval) { DayOfMonth = dayOfMonth; }
			public int DayOfMonth { get; set; }
		}

		[Serializable] public class RelativeMonthlyPattern : IntervalPattern
		{
			public RelativeMonthlyPattern(DateTime startDate, int interval, DayOfTheWeek dayOfTheWeek, DayOfTheWeekIndex dayOfTheWeekIndex) : base(startDate, interval) { DayOfTheWeek = dayOfTheWeek; DayOfTheWeekIndex = dayOfTheWeekIndex; }
			public DayOfTheWeek DayOfTheWeek { get; set; }
			public DayOfTheWeekIndex DayOfTheWeekIndex { get; set; }
		}

		[Serializable] public class YearlyPattern : Recurrence
		{
			public YearlyPattern(DateTime startDate, Month month, int dayOfMonth) : base(startDate) { Month = month; DayOfMonth = dayOfMonth; }
			public Month Month { get; set; }
			public int DayOfMonth { get; set; }
		}

		[Serializable] public class RelativeYearlyPattern : Recurrence
		{
			public RelativeYearlyPattern(DateTime startDate, Month month, DayOfTheWeek dayOfTheWeek, DayOfTheWeekIndex dayOfTheWeekIndex) : base(startDate) { Month = month; DayOfTheWeek = dayOfTheWeek; DayOfTheWeekIndex = dayOfTheWeekIndex; }
			public Month Month { get; set; }
			public DayOfTheWeek DayOfTheWeek { get; set; }
			public DayOfTheWeekIndex DayOfTheWeekIndex { get; set; }
		}
	}

	[Serializable] public class Appointment : Item
	{
		public Appointment(ExchangeService service) : base(service) { }
		public DateTime Start { get; set; }
		public DateTime End { get; set; }
		public bool IsAllDayEvent { get; set; }
		public string Location { get; set; }
		public Recurrence Recurrence { get; set; }
		protected override WellKnownFolderName mDefaultFolder() { return WellKnownFolderName.Calendar; }
	}

	[Serializable] public class Task : Item
	{
		public Task(ExchangeService service) : base(service) { }
		public DateTime? StartDate { get; set; }
		public DateTime? DueDate { get; set; }
		public double? PercentComplete { get; set; }
		public TaskStatus Status { get; set; }
		/// <summary>
		/// Derived from Status in this stub, while in EWS the server supplies it.
		/// </summary>
		public bool IsComplete { get { return Status == TaskStatus.Completed; } }
		public Recurrence Recurrence { get; set; }
		protected override WellKnownFolderName mDefaultFolder() { return WellKnownFolderName.Tasks; }
	}
}
