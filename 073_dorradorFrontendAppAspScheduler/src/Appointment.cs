/*
 * Holds one calendar entry of the scheduler, built from a recordset row of a task and its
 * allocation plus the viewing user's resource ID. The row constructor fills the task and
 * allocation fields. It also derives display times, a description that masks private entries for
 * other users, type and per-resource colors, and a multi-day flag. Layout values such as top,
 * left, height, width and the overlap counters are left for callers to set. Equality and hashing
 * rest on the allocation ID alone, and Clone copies the fields into a fresh instance.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.AspScheduler
{
    [Serializable()]
    public class Appointment : ICloneable
    {
	private int _taskID;
	private int _allocationID;
	private int _resourceID;
	private int _resourceTypeID;
	private int _appointmentTypeID;
	private string _appointmentTypeColor;
	private bool _isEvent;
	private string _appointmentCustomColor;
	private string _creatorName;

	private int _top;
	private int _left;
	private int _height;
	private int _width;

	private DateTime _taskDate;
	private DateTime _taskDueDate;
	private DateTime _allocFrom;
	private DateTime _allocTo;
	private DateTime _multiDayApptEndDate;
	private string _taskTimeFrom;
	private string _taskTimeTo;
	private string _taskDescription;
	private int _weekDay;
	private string _holiday;
	private int _apptsInSlotCount = 0;
	private List<string> _apptsInSlot = new List<string>();

	private bool _isPrivate = false;
	private bool _isReminderSet = false;
	private bool _isMultiDay = false;
	private bool _disablePopup = false;
	private bool _isCrmEvent = false;
	private string _location;

	private string _taskText;
	
	// Public Properties
	public int taskID { get { return _taskID; } set { _taskID = value; } }
	public int allocationID { get { return _allocationID; } set { _allocationID = value; } }
	public int resourceID { get { return _resourceID; } set { _resourceID = value; } }
	public int resourceTypeID { get { return _resourceTypeID; } set { _resourceTypeID = value; } }
	public int appointmentTypeID { get { return _appointmentTypeID; } set { _appointmentTypeID = value; } }
	public string appointmentTypeColor { get { return _appointmentTypeColor; } set { _appointmentTypeColor = value; } }
	public bool isEvent {get {return _isEvent;} set {_isEvent = value;} }
	public string appointmentCustomColor { get { return _appointmentCustomColor; } set { _appointmentCustomColor = value; } }
	public string creatorName {get {return _creatorName;} set {_creatorName=value;} }
	public int lOrderIndex { get; set; } = 0;
	public int lOverlapped { get; set; } = 1;
	public int top { get { return _top; } set { _top = value; } }
	public int left { get { return _left; } set { _left = value; } }
	public int height { get { return _height; } set { _height = value; } }
	public int width { get { return _width; } set { _width = value; } }
        /// <summary>
        /// Because Equals and GetHashCode compare only allocation IDs, this set holds at most one
        /// appointment per allocation ID.
        /// </summary>
        public HashSet<Appointment> CrossReferences { get; set; } = new HashSet<Appointment>(); //alle überlappten Objekte

        /// <summary>
        /// Hash and equality use only the allocation ID, so two instances with different task data
        /// but the same allocation are one key in any hash-based collection, CrossReferences
        /// included.
        /// </summary>
        public override int GetHashCode()
        {
            return this._allocationID;
        }

        public override bool Equals(object app)
        {
            Appointment a = (Appointment)app;
            return a._allocationID == this._allocationID;
        }
	public DateTime taskDate { get { return _taskDate; } set { _taskDate = value; } }
	public DateTime taskDueDate { get { return _taskDueDate; } set { _taskDueDate = value; } }
        public DateTime allocFrom { get { return _allocFrom; } set { _allocFrom = value; } }
        public DateTime allocTo { get { return _allocTo; } set { _allocTo = value; } }
        public DateTime multiDayapptEndDate { get { return _multiDayApptEndDate; } set { _multiDayApptEndDate = value; } }
	public string taskTimeFrom { get { return _taskTimeFrom; } set { _taskTimeFrom = value; } }
	public string taskTimeTo { get { return _taskTimeTo; } set { _taskTimeTo = value; } }
	public string taskDescription { get { return _taskDescription; } set { _taskDescription = value; } }
	public string AllocDesc { get; set; }
	public int weekDay { get { return _weekDay; } set { _weekDay = value; } }
	public string holiday { get { return _holiday; } set { _holiday = value; } }
	public int apptsInSlotCount { get { return _apptsInSlotCount; } set { _apptsInSlotCount = value; } }
	public List<string> apptsInSlot { get { return _apptsInSlot; } set { _apptsInSlot = value; } }
	public bool isPrivate {get {return _isPrivate;} set {_isPrivate=value;}}
	public bool isReminderSet {get {return _isReminderSet;} set {_isReminderSet=value;}}
	public bool isMultiDay {get {return _isMultiDay;} set {_isMultiDay=value;} } 
	public bool disablePopup {get {return _disablePopup;} set {_disablePopup=value;}}
	public bool isCrmEvent {get {return _isCrmEvent;} set {_isCrmEvent=value;} }
	public string location {get {return _location;} set {_location=value;}}
	public string taskText {get {return _taskText;} set {_taskText=value;}}
    public Appointment()
    {
    }

    /// <summary>
    /// Reads one task/allocation row; lUserResourceID is the viewer's resource and decides whether
    /// a private entry is masked. Every field comes from a named column, so the query behind rs
    /// must return all of them, TaskDesc and TaskType included.
    /// </summary>
    public Appointment(ClientInfo oClientInfo, Recordset rs, int lUserResourceID)
	{
	    this.taskID = rs["TaskID"].lValue;
	    this.allocationID = rs["AllocationID"].lValue;
	    this.resourceID = rs["ResourceID"].lValue;
	    this.isPrivate = rs["IsPrivate"].bValue;
		this.isReminderSet = rs["Remind"].bValue;
	    this.appointmentTypeID = rs["AppointmentTypeID"].lValue;
	    this.creatorName = rs["CreatorName"].sValue;
	    this.taskDate = rs["TaskDate"].dtValue;
	    this.taskDueDate = rs["TaskDueDate"].dtValue;
	    this.AllocDesc = rs["AllocDesc"].sValue;
	    this.allocFrom = rs["AllocFrom"].dtValue;
	    this.allocTo = rs["AllocTo"].dtValue;
        // The weekday comes from the allocation start, not from the task date.
        this.weekDay = DataTypeFunctions.glCInt(allocFrom.DayOfWeek);
	    // Only the exact string "5" in TaskType marks an event.
	    this.isEvent = rs["TaskType"].sValue == "5";
	    this.taskText = rs["TaskText"].sValue;

	    // If either task time is DB null, both display times come from the allocation range.
	    // Otherwise each side falls back on its own to the task date or due date when its value
	    // reads as DateTime.MinValue. The "t" format is the current culture's short time pattern.
	    if (DataTypeFunctions.IsDBNull(rs["TaskTimeFrom"].Value) || DataTypeFunctions.IsDBNull(rs["TaskTimeTo"].Value)) {
		this.taskTimeFrom = allocFrom.ToString("t");
		this.taskTimeTo = allocTo.ToString("t"); 
	    }  else {
		if (rs["TaskTimeFrom"].dtValue == DateTime.MinValue)
		    this.taskTimeFrom = this.taskDate.ToString("t");
		else
		    this.taskTimeFrom = rs["TaskTimeFrom"].dtValue.ToString("t");
		if (rs["TaskTimeTo"].dtValue == DateTime.MinValue)
		    this.taskTimeTo = this.taskDueDate.ToString("t");
		else
		    this.taskTimeTo = rs["TaskTimeTo"].dtValue.ToString("t");
	    }
	    
	    // Private entries of another resource get the translated private label and no popup. This
	    // test runs before the TaskID test, so masking also covers planning-only rows. A row
	    // without a TaskID gets the translated planning prefix followed by AllocDesc.
	    if (this.isPrivate && !(lUserResourceID == this.resourceID)) {
		this.taskDescription = Dictionary.gsTranslate(oClientInfo, "privat");
		this.disablePopup = true;
	    } else if (DataTypeFunctions.IsDBNull(rs["TaskID"].Value))
		this.taskDescription = Dictionary.gsTranslate(oClientInfo, "Planung") + ": " + this.AllocDesc;
	    else {
		// A task row with an empty TaskDesc shows the allocation description instead.
		this.taskDescription = rs["TaskDesc"].sValue;
		if (string.IsNullOrEmpty(this.taskDescription))
		    this.taskDescription = this.AllocDesc;
	    } if (this.appointmentTypeID != 0)
		this.appointmentTypeColor = DataMethods.gsGetDBValue(oClientInfo, "Color", "tdAppointmentTypes", "AppointmentTypeID=" + appointmentTypeID);
	    // The per-resource color preference may hold several ';'-separated values. Only the first
	    // is used, and a string without ';' is used whole.
	    string calUserColor = User.gsGetUserPreference(oClientInfo, "calApptColor_" + resourceID);
	    appointmentCustomColor = calUserColor.Split(';')[0];
	    // With a task date set, the entry is multi-day when the due date falls on a later calendar
	    // day, e.g. the 10th at 23:00 to the 11th at 01:00, and the end date is set only then.
	    // Without a task date the allocation range decides: a day difference above one counts, and
	    // the end date is always the allocation end.
	    if (this.taskDate > DateTime.MinValue) {
		if (this.taskDate.Date < this.taskDueDate.Date) {
		    this.isMultiDay = true;
		    this.multiDayapptEndDate = this.taskDueDate;
		}
	    } else {
		this.isMultiDay = DataTypeFunctions.DateDiff("d", this.allocFrom, this.allocTo) > 1;
		this.multiDayapptEndDate = this.allocTo;
	    }
	}

	/// <summary>
	/// Builds a new instance field by field. apptsInSlot is assigned by reference, so the copy and
	/// the original share one list.
	/// </summary>
	public object Clone() {
		Appointment a = new Appointment();

		a.taskID = taskID;
		a.allocationID = allocationID;
		a.resourceID = resourceID;
		a.resourceTypeID = resourceTypeID;
		a.appointmentTypeID = appointmentTypeID;
		a.appointmentTypeColor = appointmentTypeColor;
		a.isEvent = isEvent;
		a.appointmentCustomColor = appointmentCustomColor;
		a.creatorName = creatorName;
	    a.top = top;
	    a.left = left;
	    a.height = height;
	    a.width = width;
		a.taskDate = this.taskDate;
		a.taskDueDate = this.taskDueDate;
		a.multiDayapptEndDate = this.multiDayapptEndDate;
		a.taskTimeFrom = taskTimeFrom;
		a.taskTimeTo = taskTimeTo;
		a.allocFrom = allocFrom;
		a.allocTo = allocTo;
		a.taskDescription = taskDescription;
		a.AllocDesc = AllocDesc;
		a.weekDay = weekDay;
		a.holiday = holiday;
		a.apptsInSlotCount = apptsInSlotCount;
		a.apptsInSlot = apptsInSlot;
		a.isPrivate = isPrivate;
		a.isReminderSet = isReminderSet;
		a.isMultiDay = isMultiDay;
		a.disablePopup = disablePopup;
		a.isCrmEvent = isCrmEvent;
		a.location = location;

		return a;
	}
    }
}
