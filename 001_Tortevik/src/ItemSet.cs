/*
 * Holds a named, described set of items and converts it to and from one pipe-delimited string.
 * ToGlobal writes the name, the description and each item's name, each followed by "|", so "Kit",
 * "Starter" with items A and B gives "Kit|Starter|A|B|". FromGlobal splits that string, drops the
 * empty entry after the last "|", and rebuilds each item by looking its name up in the item
 * database.
 */
using ItemManager = Tortevik.ItemManager;
using SurvivorManager = Tortevik.SurvivorManager;
using EventsManager = Tortevik.EventsManager;
using GameManager = Tortevik.GameManager;
using GameState = Tortevik.GameState;

using System;

[Serializable]
[Tortevik.ExposeToEngine]
public class ItemSet
{
	private string _name;
	private string _desc;
	private ItemManager.ItemCollection _items;

	public string ToGlobal()
	{
		string tmp = _name + "|" + _desc + "|";
		foreach (ItemManager.Item i in _items) {
			tmp += i.Name + "|";
		}
		return (tmp);
	}

	public static object FromGlobal(string state)
	{
		// Entries 0 and 1 are name and description; entries from index 2 on are item names, so a
		// string with only two entries yields an empty collection.
		string[] data = state.Split(new string[] { "|" }, StringSplitOptions.RemoveEmptyEntries);

		string name = data[0];
		string desc = data[1];
		ItemManager.ItemCollection items = new ItemManager.ItemCollection();

		if (data.Length > 2) {
			for (int i = 2; i < data.Length; i++) {
				items.Add (ItemManager.ItemDatabase.GetItemWithName (data [i]));
			}
		}
		
		return new ItemSet(name, desc, items);
	}

	//Properties
	public string name {
		get {
			return _name;
		} set {
			_name = value;
		}
	}

	public string description {
		get {
			return _desc;
		} set {
			_desc = value;
		}
	}

	public ItemManager.ItemCollection items {
		get {
			// Builds a new collection from each item's Clone result, so adding to or removing from
			// the returned collection leaves _items unchanged.
			ItemManager.ItemCollection itemc = new ItemManager.ItemCollection ();
			foreach (ItemManager.Item i in _items) {
				itemc.Add(i.Clone(SetVariableIntegers: true));
			}
			return itemc;
		} set {
			_items = value;
		}
	}

	//Constructor
	public ItemSet(string name, string description, ItemManager.ItemCollection items)
	{
		this.name = name;
        this.description = description;
		this.items = items;
	}
}
