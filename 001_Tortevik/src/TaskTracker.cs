using System;
using System.Collections.Generic;

using static Tortevik.SurvivorManager;
using static Tortevik.LocationManager;
using static Tortevik.TaskManager;
using static Tortevik.ItemManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.DataManager;
using Tortevik;

/// <summary>
/// This class tracks all details about a particular task. It
/// can be configured to track specific details about a task through
/// its functions. Keeping this data allows us to generate statistics
/// about a certain task, among other things.
/// </summary>
public class TaskTracker {
	private Task _t;

	private Dictionary<string, int> task_specific_variables = 
		new Dictionary<string, int>();
	//Dictionary format is [Survivor's full name] -> [int[] (success, failure)]
	private Dictionary<string, int[]> s_success =
		new Dictionary<string, int[]>();
	private ScoreCollection<Location> loc_performed
		= new ScoreCollection<Location>();
	private ScoreCollection<string> item_usage
		= new ScoreCollection<string>();
	
	public void SaveState(ref ObjectSaver saver){
		saver.Save("TaskName", _t.Name);

		saver.StartList("TaskVariables");
		foreach(string variable in task_specific_variables.Keys){
			saver.AddToList(variable + "|" + 
			                task_specific_variables[variable].ToString());
		}
		saver.EndList();
		
		saver.StartList("Successes");
		foreach(string survivor in s_success.Keys){
			string line = "";
			string sub = "";
			foreach(int val in s_success[survivor]){
				sub += val.ToString() + ",";
			}
			line = survivor + "|" + sub;
			saver.AddToList(line);
		}
		saver.EndList();

		saver.StartList("LocationsPerformed");
		foreach(Location loc in loc_performed){
			saver.AddToList(GameState.Locations.AllLocations.IndexOf(loc).ToString()
			                + "|" + 
			                loc_performed[loc].ToString()
							);
		}
		saver.EndList();

		saver.StartList("ItemUsage");
		foreach(string item in item_usage){
			saver.AddToList(item + "|" + 
			                item_usage[item].ToString());
		}
		saver.EndList();
	}

	public static void LoadState(ref ObjectLoader<TaskTracker> loader){
		TaskTracker def = loader.GameObject;

		def._t = TaskDatabase[loader.Load<string>("TaskName")].Clone();

		foreach(string line in loader.GetList("TaskVariables")){
			def.task_specific_variables.Add(line.Split(new char[]{'|'})[0],
				Convert.ToInt32(line.Split(new char[]{'|'})[1])
			);
		}
		
		foreach(string line in loader.GetList("Successes")){
			string survivor = line.Split(new char[]{'|'})[0];
			int[] val = new int[2];
			string values = line.Split(new char[]{'|'})[1];
			val[0] = Convert.ToInt32(values.Split(new char[]{','})[0]);
			val[1] = Convert.ToInt32(values.Split(new char[]{','})[1]);
			def.s_success.Add(survivor, val);
		}
		foreach(string line in loader.GetList("LocationsPerformed")){
			Location loc = GameState.Locations.AllLocations[Convert.ToInt32(
				line.Split(new char[]{'|'})[0]
			)];
			float vals = Convert.ToSingle(line.Split(new char[]{'|'})[1]);
			def.loc_performed.Add(loc, vals);
		}
		foreach(string line in loader.GetList("ItemUsage")){
			string item = line.Split(new char[]{'|'})[0];
			float vals = Convert.ToSingle(line.Split(new char[]{'|'})[1]);
			def.item_usage.Add(item, vals);
		}

		loader.GameObject = def;
	}

	public List<string> GetAllSurvivorKeys(){
		List<string> survivors = new List<string>(s_success.Keys);
		return survivors;
	}

	public TaskTracker () {

	}
	public TaskTracker(Task task) {
		_t = task;
	}

	/// <summary>
	/// Track a particular variable that is dependent on your task. Multiple
	/// variables can be kept track of
	/// </summary>
	/// <param name="key">The variable name in question</param>
	/// <param name="value">The value to add to the variable</param>
	public void IncrementTaskVariable(string key, int value = 1){
		if (!task_specific_variables.ContainsKey(key)) {
			task_specific_variables.Add(key, 0);
		}
		task_specific_variables[key] += value;
	}

	/// <summary>
	/// Decrements a task specific variable, never to go below 0
	/// </summary>
	/// <param name="key">Key.</param>
	/// <param name="value">Value.</param>
	public void DecrementTaskVariable(string key, int value) {
		if (!task_specific_variables.ContainsKey(key)) {
			task_specific_variables.Add(key, 0);
		}
		task_specific_variables[key] = 
			Math.Max(0, task_specific_variables[key] - value);
	}
	
	/// <summary>
	/// Record a successful attempt of this task by survivor s
	/// </summary>
	/// <param name="s">The Survivor that performed the task</param>
	/// <param name="count">The number of times this survivor successfully
	/// performed the task. Defaults to 1</param>
	public void SurvivorSuccess(Survivor s, int count = 1){
		string s_name = s.FirstName + " " + s.LastName;
		if (!s_success.ContainsKey(s_name)) {
			s_success.Add(s_name, new int[2]);	
		}
		s_success[s_name][0] += count;
	}

	/// <summary>
	/// Record a failed attempt of this task by survivor s
	/// </summary>
	/// <param name="s">The Survivor that performed the task</param>
	/// <param name="count">The number of times this survivor failed to
	/// to perform the task. Defaults to 1</param>
	public void SurvivorFail(Survivor s, int count = 1){
		string s_name = s.FirstName + " " + s.LastName;
		if (!s_success.ContainsKey(s_name)) {
			s_success.Add(s_name, new int[2]);	
		}
		s_success[s_name][1] += count;
	}

	/// <summary>
	/// Get the ratio of times that this survivor succeeded at their
	/// given task, where 1 is always successful and 0 is never successful
	/// </summary>
	/// <returns>Ratio of successes/total attempts for this survivor</returns>
	/// <param name="s_name">The survivor's full name</param>
	public float SurvivorRatio(string s_name){
		if (!s_success.ContainsKey(s_name)) {
			return 0f;
		}
		float total = s_success[s_name][0] + s_success[s_name][1];
		float ratio = (float)s_success[s_name][0] / total;
		return ratio;
	}

	/// <summary>
	/// Increments the location activity count of a given location
	/// </summary>
	/// <param name="loc">The location of note</param>
	/// <param name="count">The value to increment the count by</param>
	public void IncrementLocationActivity(Location loc, int count = 1){
		if (loc != null){
			if(!loc_performed.Contains(loc)){
				loc_performed.Add(loc, 0);
			}
			loc_performed[loc] += count;
		}
	}
	
	/// <summary>
	/// Increments the count that an item was used for this task
	/// </summary>
	/// <param name="item">The item item of note</param>
	/// <param name="count">The value to increment on this item</param>
	public void IncrementItemUsage(Item item, int count = 1){
		if(!item_usage.Contains(item.Name)){
			item_usage.Add(item.Name, 0);
		}
		item_usage[item.Name] += count;
	}
	
	/// <summary>
	/// Retrieves a ScoreCollection representing all survivors with a
	/// score that is the ratio of their success/total for this task
	/// </summary>
	/// <returns>
	/// A ScoreCollection of type string, representing survivor's full names
	/// and their score is the ratio as described aboce.
	/// </returns>
	public ScoreCollection<string> GetScoredSurvivorsOnRatio(){
		ScoreCollection<string> survivors = new ScoreCollection<string>();
		foreach(KeyValuePair<string, int[]> kvp in s_success){
			if(!survivors.Contains(kvp.Key)){
				survivors.Add(kvp.Key, 
				              SurvivorRatio(kvp.Key));
			}
		}
		return survivors;
	}

	/// <summary>
	/// Puts all task specific variables into a string dictionary to easily
	/// display on results pages.
	/// </summary>
	public Dictionary<string, string> GetTaskSpecificVariables(){
		Dictionary<string, string> columnData = new Dictionary<string, string>();
		foreach(KeyValuePair<string, int> kvp in task_specific_variables){
			columnData.Add(kvp.Key, 
			               kvp.Value.ToString());
		}
		return columnData;	
	}

	public Dictionary<string, string> GetBestAndWorst(){
		ScoreCollection<string> survivors = new ScoreCollection<string>();
		foreach(KeyValuePair<string, int[]> kvp in s_success){
			if(!survivors.Contains(kvp.Key)){
				survivors.Add(kvp.Key, 
				              SurvivorRatio(kvp.Key));
			}
		}

		Dictionary<string, string> output = new Dictionary<string, string>();
		if (survivors.Count > 0) {
			output.Add("Best at " + _t.Gerund.ToLower(), 
			            survivors[0]);
		}
		if(survivors.Count > 1){
			output.Add("Worst at " + _t.Gerund.ToLower(),
			            survivors.LastItem);
		}
		
		return output;	
	}

	public Dictionary<string, string> GetMostUsefulItem(){
		//Items column gets computed below here
		Dictionary<string, string> output = new Dictionary<string, string>();
		if(item_usage.Count > 0){
			output.Add("Most used item for " + _t.Gerund.ToLower(), 
			            item_usage[0]);
		}
		else{
			output.Add("Most used item for " + _t.Gerund.ToLower(), 
			            "None");
		}
		return output;
	}
	
	/// <summary>
	/// Debug output all of the tracked data for this task
	/// </summary>
	public void OutputStatus(){
		DebugHelper dh = new DebugHelper(_t.Name + " status output",
		                                 30);
		dh.Add("Survivor success", "");
		foreach(string s in GetScoredSurvivorsOnRatio()){
			int temp = (int)Math.Round(SurvivorRatio(s)*100);
			string value = temp 
				+ "% (" + (s_success[s][0] + s_success[s][1]).ToString() + ")";
			dh.Add("  " + s, 
			       value);
		}
		dh.Add("Location activity", "");
		loc_performed.Sort(SortModes.Descending);
		foreach(Location loc in loc_performed){
			dh.Add("  " + loc.Name,
			       (int)loc_performed[loc]);
		}
		dh.Add("Item use", "");
		item_usage.Sort(SortModes.Descending);
		foreach(string item in item_usage){
			dh.Add("  " + item, 
			       (int)item_usage[item]);
		}
		dh.Add("Other task variables", "");
		foreach(KeyValuePair<string, int> kvp in task_specific_variables){
			dh.Add("  " + kvp.Key, kvp.Value);
		}
		dh.OutputToDebugger();
	}
}
