using System;
using System.Collections.Generic;

using static Tortevik.SurvivorManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.DataManager;

public class EventTracker {
	private string event_name;
	
	private Dictionary<string, int> event_variables = 
		new Dictionary<string, int>();
	private Dictionary<string, ScoreCollection<string>> survivor_event_variables
		= new Dictionary<string, ScoreCollection<string>>();
	public void SaveState(ref ObjectSaver saver){
		saver.Save("EventName", event_name);
		saver.StartList("EventVariables");
		foreach(string key in event_variables.Keys){
			saver.AddToList(key + "|" + event_variables[key].ToString());
		}
		saver.EndList();

		saver.StartList("SurvivorEventVariables");
		foreach(string key in survivor_event_variables.Keys){
			string vars = key + "|";
			foreach(string s in survivor_event_variables[key]){
				vars += s + ",";
				vars += survivor_event_variables[key][s].ToString() + "|";
			}
			saver.AddToList(vars);
		}
		saver.EndList();
	}

	public static void LoadState(ref ObjectLoader<EventTracker> loader){
		EventTracker def = loader.GameObject;

		def.event_name = loader.Load<string>("EventName");
		foreach(string line in loader.GetList("EventVariables")){
			def.event_variables.Add(line.Split(new char[]{'|'})[0],
				Convert.ToInt32(line.Split(new char[]{'|'})[1])
			);
		}
		
		foreach(string line in loader.GetList("SurvivorEventVariables")){
			string key = line.Split(new char[]{'|'})[0];
			ScoreCollection<string> vals = new ScoreCollection<string>();
			string[] v = line.Split(new char[]{'|'}, 
				StringSplitOptions.RemoveEmptyEntries
			);
			foreach(string a in v){
				if(a.Contains(",")){
					string s = a.Split(new char[]{','})[0];
					float value = Convert.ToSingle(a.Split(new char[]{','})[1]);
					vals.Add(s, value);
				}
			}
			def.survivor_event_variables.Add(key, vals);
		}
		
		loader.GameObject = def;
	}

	public EventTracker () {

	}

	public EventTracker(string e_name) {
		event_name = e_name;
	}

	/// <summary>
	/// Track a particular variable that is dependent on your tasks. Multiple
	/// variables can be kept track of
	/// </summary>
	/// <param name="key">The variable name in question</param>
	/// <param name="value">The value to add to the variable</param>
	public void IncrementEventVariable(string key, int value = 1) {
		if (!event_variables.ContainsKey(key)) {
			event_variables.Add(key, 0);	
		}
		event_variables[key] += value;
	}

	/// <summary>
	/// Decrements an event variable, never to go below 0
	/// </summary>
	/// <param name="key">Key.</param>
	/// <param name="value">Value.</param>
	public void DecrementEventVariable(string key, int value) {
		if (!event_variables.ContainsKey(key)) {
			event_variables.Add(key, 0);	
		}
		event_variables[key] = 
			Math.Max(0, event_variables[key] - value);
	}

	/// <summary>
	/// Track a particular variable on a per-survivor basis. You can have multiple
	/// of these per task
	/// </summary>
	/// <param name="key">Key.</param>
	/// <param name="s">S.</param>
	/// <param name="value">Value.</param>
	public void IncrementSurvivorEventVariable(string key, 
	                                           Survivor s, 
	                                           int value) {
		if(!survivor_event_variables.ContainsKey(key)){
			survivor_event_variables.Add(key, new ScoreCollection<string>());
		}
		ScoreCollection<string> col = survivor_event_variables[key];
		string s_name = s.FirstName + " " + s.LastName;
		if(!col.Contains(s_name)){
			col.Add(s_name, 0f);
		}
		col[s_name] += value;
	}

	public Dictionary<string, string> GetEventVariables(){
		Dictionary<string, string> columnData = new Dictionary<string, string>();
		foreach(KeyValuePair<string, int> kvp in event_variables){
			columnData.Add(kvp.Key, 
			               kvp.Value.ToString());
		}
		return columnData;	
	}

	/// <summary>
	/// Gets the best suited survivor for each event variable, and stores them
	/// in a dictionary of strings (string variable, string survivor) to display
	/// on the collection statistics page
	/// </summary>
	/// <returns>The best survivor event variables.</returns>
	public Dictionary<string, string> GetBestSurvivorEventVariables(){
		Dictionary<string, string> columnData = new Dictionary<string, string>();
		foreach(KeyValuePair<string, ScoreCollection<string>> kvp 
		        in survivor_event_variables){
			kvp.Value.Sort(SortModes.Descending);

			columnData.Add(kvp.Key, kvp.Value[0]);
		}
		return columnData;	
	}

	public void OutputStatus(){
		DebugHelper dh = new DebugHelper(event_name + " status output",
		                                 30);
		foreach(KeyValuePair<string, int> kvp in event_variables){
			dh.Add(kvp.Key ?? "", kvp.Value);
		}
		foreach(KeyValuePair<string, ScoreCollection<string>> kvp
		        in survivor_event_variables){
			dh.Add(kvp.Key, "");
			kvp.Value.Sort(SortModes.Descending);
			foreach(string s in kvp.Value){
				dh.Add("  " + s, 
				       kvp.Value[s].ToString());
			}
		}
		dh.OutputToDebugger();
	}
}
