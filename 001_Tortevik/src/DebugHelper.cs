using System.Collections.Generic;
using System.Windows.Forms;
using static Tortevik.ItemManager;
using static Tortevik.SurvivorManager;
using static Tortevik.LocationManager;
using Tortevik;

/*
 * This class stores, formats, and outputs a 
 * debug dictionary of strings. It is meant to help out 
 * with the debugging of whatever class you're in, basically
 * allowing you to look up multiple values all at once to 
 * 'get the big picture'. There are versions of add for everything
 * you could need it for: StringValues, Items, Survivors, Locations, etc.
 * You would, for obvious reasons, most likely use this in controlflow.
 */
public class DebugHelper
{
    private string title;
    private int col_width;
    private Dictionary<string, string> debug_dict = new Dictionary<string, string>();
    
    /*
     * Constructor --
     * output title is the title of the section in the output,
     * and the key col width is the width of the key/value column.
     */
    public DebugHelper(string output_title = "DebugHelper", int key_col_width = 30)
    {
        this.title = output_title;
        this.col_width = key_col_width;
    }

    /*
     * The method overloads below are for adding to the debug dict.
     * To access the inner dictionary, use the debug_dict variable!
     */

    public void Add(Dictionary<string, string> dict)
    {
        foreach (KeyValuePair<string, string> p in dict)
        {
            this.AddStringValue(p.Key, p.Value);
        }
    }

    public void Add(Dictionary<string, int> dict)
    {
        foreach (KeyValuePair<string, int> p in dict)
        {
            this.AddStringValue(p.Key, p.Value.ToString());
        }
    }

    public void Add(string key, ItemCollection items)
    {
        this.AddStringValue(key, items.ToGroupedString());
    }

    public void Add(string key, List<string> list)
    {
        this.AddStringValue(key, HelperFunctions.GetStringSeq(list, 0));
    }

    public void Add(string key, Item item)
    {
        this.AddStringValue(key, item.Name);
    }

    public void Add(string key, string value)
    {
        this.AddStringValue(key, value);
    }

    public void Add(string key, Survivor s)
    {
        string val = "Null";

        if (s != null)
        {
            val = s.Name;
        }

        this.AddStringValue(key, val);
    }

    public void Add(string key, SurvivorCollection s_s)
    {
        string val = "Null";

        if (s_s != null)
        {
            if (s_s.Count == 0)
            {
                val = "Empty collection";
            }
            else
            {
                val = s_s.ToString();
            }
        }

        this.AddStringValue(key, val);
    }

    public void Add(string key, Location loc)
    {
        string val = "Null";

        if (loc != null)
        {
            val = loc.Name;
        }

        this.AddStringValue(key, val);
    }

    public void Add(string key, bool flag)
    {
        this.AddStringValue(key, flag.ToString());
    }

    public void Add(string key, int number)
    {
        this.AddStringValue(key, number.ToString());
    }

    public void Add(string key, float number)
    {
        this.AddStringValue(key, number.ToString());
    }

    public void Add(string key)
    {
        this.AddStringValue(key, null);
    }

    private void AddStringValue(string key, string value)
    {
        string val = "Null";

        if (value != null)
        {
            val = value;
        }

        if (debug_dict.ContainsKey(key))
        {
            for (int i = 0; i < 1000; i++)
            {
                key = key + "_" + i.ToString();
                if (!debug_dict.ContainsKey(key))
                {
                    break;
                }
            }
        }

        if (!debug_dict.ContainsKey(key))
        {
            this.debug_dict.Add(key, val);
        }
    }

    /*
     * Output methods (Log, to file, or clipboard).
     */
    
    public void OutputToDebugger()
    {
        if (this.debug_dict.Count > 0)
        {
            HelperFunctions.PrettyPrintDictToDebugger(this.debug_dict, this.title, this.col_width, false);
        }
    }

    public void OutputToFile()
    {
        if (this.debug_dict.Count > 0)
        {
            HelperFunctions.PrettyPrintDictToDebugger(this.debug_dict, this.title, this.col_width, true);
        }
    }

    public void OutputToClipboard()
    {
        if (this.debug_dict.Count > 0)
        {
            Clipboard.SetText(HelperFunctions.PrettyPrintDictToString(this.debug_dict, this.title, this.col_width));
        }
    }

    public void Clear()
    {
        List<string> keys = new List<string>();
        foreach (KeyValuePair<string, string> p in this.debug_dict)
        {
            keys.Add(p.Key);
        }

        foreach (string key in keys)
        {
            this.debug_dict.Remove(key);
        }
    }

}
