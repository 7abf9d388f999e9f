/*
 * Builds a JSON document as a tree of JsonItem nodes. jsonItemType marks each node as a collection
 * (JSON object), a scalar property or an array. Children sit in a list that is created on first
 * add. A scalar's value is kept as text in valueString, and propertyType decides how that text is
 * rendered. The BuildAdd* methods add or update direct children found by case-insensitive name.
 * The Get* methods search direct children by name and type, convert the stored text, and take the
 * first match. ToJsonString walks the tree recursively to produce JSON text.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Globalization;

namespace Common
{
  public class JsonItem
  {
    /// <summary>
    /// ToJsonString handles Collection, Property and Array; a node of type Nothing or Object writes
    /// no brackets of its own, only its children.
    /// </summary>
    public enum JsonItemType : int { Nothing, Collection, Property, Array, Object }
    public enum JsonType { Object, Array }
    public enum PropertyType { Nothing, String, Number, Bool, Null }

    /// <summary>
    /// Within this class only DebugOut reads this, to label unnamed arrays.
    /// </summary>
    public JsonItem.JsonType jsonType;
    public JsonItem.JsonItemType jsonItemType;
    public string name;
    public JsonItem.PropertyType propertyType;
    /// <summary>
    /// Numbers are stored with '.' as decimal separator, and booleans as "true" or "false".
    /// </summary>
    public string valueString = string.Empty;
    /// <summary>
    /// Set only by the two-argument constructor; the BuildAdd methods and AddItem leave it unset.
    /// </summary>
    public JsonItem masterItem;

    public int Count
    {
      get
      {
        if (list != null)
        {
          return list.Count;
        }
        return 0;
      }
    }

    // private
    private List<JsonItem> list;
    /// <summary>
    /// Spaces per indent level; every ToJsonString call overwrites it, and AddTab reads it.
    /// </summary>
    private byte tabSize = 2;

    /// <summary>
    /// A new node is an empty collection with no name and no parent.
    /// </summary>
    public JsonItem()
    {
      jsonItemType = JsonItem.JsonItemType.Collection;
    }

    /// <summary>
    /// The node adds itself to the parent's children, so callers must not AddItem it again or it
    /// would appear twice.
    /// </summary>
    public JsonItem(JsonItem parMasterItem, JsonItem.JsonItemType parJsonItemType)
    {
      masterItem = parMasterItem;
      jsonItemType = parJsonItemType;
      if (parMasterItem != null)
      {
        parMasterItem.AddItem(this);
      }
    }


    /// <summary>
    /// Null or empty text adds nothing and returns false; use BuildAddPropertyAlsoEmpty to store an
    /// empty string.
    /// </summary>
    public bool BuildAddProperty(string parName, string parText)
    {
      if (string.IsNullOrEmpty(parText))
      {
        return false;
      }
      return BuildAddPropertyAlsoEmpty(parName, parText);
    }


    /// <summary>
    /// If a child with this name exists, its value is replaced only when it is a string property;
    /// any other kind returns false unchanged. Otherwise a new string property is appended.
    /// </summary>
    public bool BuildAddPropertyAlsoEmpty(string parName, string parText)
    {
      JsonItem t;

      if (parText == null)
      {
        return false;
      }

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if (string.Compare(list[i].name, parName, true) == 0)
          {
            if ((list[i].jsonItemType == JsonItem.JsonItemType.Property) && (list[i].propertyType == JsonItem.PropertyType.String))
            {
              list[i].valueString = parText;
              return true;
            }
            return false;
          }
        }
      }

      t = new JsonItem();
      t.jsonItemType = JsonItem.JsonItemType.Property;
      t.propertyType = JsonItem.PropertyType.String;
      t.name = parName;
      t.valueString = parText;
      this.AddItem(t);
      return true;
    }


    public bool BuildAddProperty(string parName, double parNumber)
    {
      JsonItem t;
      // The en-us culture fixes the decimal separator, so 1.5 is stored as "1.5" whatever the
      // current culture is.
      CultureInfo ci = new CultureInfo("en-us");

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if (string.Compare(list[i].name, parName, true) == 0)
          {
            if ((list[i].jsonItemType == JsonItem.JsonItemType.Property) && (list[i].propertyType == JsonItem.PropertyType.Number))
            {
              list[i].valueString = parNumber.ToString(ci);
              return true;
            }
            return false;
          }
        }
      }

      t = new JsonItem();
      t.jsonItemType = JsonItem.JsonItemType.Property;
      t.propertyType = JsonItem.PropertyType.Number;
      t.name = parName;
      t.valueString = parNumber.ToString(ci);
      this.AddItem(t);
      return true;
    }


    /// <summary>
    /// Same lookup as the other overloads: an existing Bool child is overwritten, an existing child
    /// of another kind returns false, and otherwise a new child is appended.
    /// </summary>
    public bool BuildAddProperty(string parName, bool parValue)
    {
      JsonItem t;

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if (string.Compare(list[i].name, parName, true) == 0)
          {
            if ((list[i].jsonItemType == JsonItem.JsonItemType.Property) && (list[i].propertyType == JsonItem.PropertyType.Bool))
            {
              if (parValue == true)
              {
                list[i].valueString = "true";
              }
              else
              {
                list[i].valueString = "false";
              }
              return true;
            }
            return false;
          }
        }
      }

      t = new JsonItem();
      t.jsonItemType = JsonItem.JsonItemType.Property;
      t.propertyType = JsonItem.PropertyType.Bool;
      t.name = parName;
      if (parValue == true)
      {
        t.valueString = "true";
      }
      else
      {
        t.valueString = "false";
      }
      this.AddItem(t);
      return true;
    }


    /// <summary>
    /// An existing collection with the same name is replaced at the same index, which keeps child
    /// order. A same-named child of another kind returns false. Otherwise parItem is appended.
    /// parItem's name is overwritten either way.
    /// </summary>
    public bool BuildAddProperty(string parName, JsonItem parItem)
    {
      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if (string.Compare(list[i].name, parName, true) == 0)
          {
            if (list[i].jsonItemType == JsonItem.JsonItemType.Collection)
            {
              list.RemoveAt(i);
              parItem.name = parName;
              list.Insert(i, parItem);
              return true;
            }
            return false;
          }
        }
      }

      parItem.name = parName;
      this.AddItem(parItem);
      return true;
    }


    /// <summary>
    /// Appends an unnamed string element to the named array, creating the array if needed; a
    /// same-named child that is not an array returns false.
    /// </summary>
    public bool BuildAddArrayItem(string parName, string parText)
    {
      JsonItem et = null;
      JsonItem t;

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if (string.Compare(list[i].name, parName, true) == 0)
          {
            if (list[i].jsonItemType == JsonItem.JsonItemType.Array)
            {
              // The first element decides the array's element kind; an array that starts with a
              // number refuses string elements.
              if ( (list[i].Count > 0) && (list[i].list[0].propertyType != JsonItem.PropertyType.String) )
              {
                return false;
              }
              et = new JsonItem();
              et.jsonItemType = JsonItem.JsonItemType.Property;
              et.propertyType = JsonItem.PropertyType.String;
              et.valueString = parText;
              list[i].AddItem(et);
              return true;
            }
            return false;
          }
        }
      }

      t = new JsonItem();
      t.jsonItemType = JsonItem.JsonItemType.Array;
      t.name = parName;
      et = new JsonItem();
      et.jsonItemType = JsonItem.JsonItemType.Property;
      et.propertyType = JsonItem.PropertyType.String;
      et.valueString = parText;
      t.AddItem(et);
      this.AddItem(t);
      return true;
    }



    /// <summary>
    /// Unlike the string overload, this one does no element-type check, so mixed arrays can be
    /// built here.
    /// </summary>
    public bool BuildAddArrayItem(string parName, JsonItem parItem)
    {
      JsonItem t;

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if (string.Compare(list[i].name, parName, true) == 0)
          {
            if (list[i].jsonItemType == JsonItem.JsonItemType.Array)
            {
              list[i].AddItem(parItem);
              return true;
            }
            return false;
          }
        }
      }

      t = new JsonItem();
      t.jsonItemType = JsonItem.JsonItemType.Array;
      t.name = parName;
      t.AddItem(parItem);
      this.AddItem(t);
      return true;
    }



    public bool IsEmpty()
    {
      if ((list == null) || (list.Count == 0))
      {
        return true;
      }
      return false;
    }

    public JsonItem GetItem(int parIndex)
    {
      if ((list != null) && (parIndex >= 0) && (parIndex < list.Count))
      {
        return list[parIndex];
      }
      return null;
    }

    /// <summary>
    /// The node itself is checked first: if it is a string property with this name, its own value
    /// is returned. Otherwise the direct children are searched, and null means no match.
    /// </summary>
    public string GetPropertyString(string parName)
    {
      if ((propertyType != JsonItem.PropertyType.Nothing) && (propertyType == JsonItem.PropertyType.String))
      {
        if (string.Compare(name, parName, true) == 0)
        {
          return valueString;
        }
      }

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if ((string.Compare(list[i].name, parName, true) == 0) && (list[i].propertyType == JsonItem.PropertyType.String))
          {
            return list[i].valueString;
          }
        }
      }
      return null;
    }

    /// <summary>
    /// Children with a matching name but a non-Number type are skipped. The first Number match is
    /// parsed with int.Parse in the current culture; if that fails (e.g. "3.5"), the default is
    /// returned rather than searching further.
    /// </summary>
    public int GetPropertyInt(string parName, int parDefault)
    {
      int res;

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if ((string.Compare(list[i].name, parName, true) == 0) && (list[i].propertyType == JsonItem.PropertyType.Number))
          {
            try
            {
              res = int.Parse(list[i].valueString);
            }
            catch
            {
              break;
            }
            return res;
          }
        }
      }
      return parDefault;
    }

    /// <summary>
    /// Same search as GetPropertyInt. A text such as "-1" fails UInt32.Parse and gives the default.
    /// </summary>
    public UInt32 GetPropertyUInt32(string parName, UInt32 parDefault)
    {
      UInt32 res;

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if ((string.Compare(list[i].name, parName, true) == 0) && (list[i].propertyType == JsonItem.PropertyType.Number))
          {
            try
            {
              res = UInt32.Parse(list[i].valueString);
            }
            catch
            {
              break;
            }
            return res;
          }
        }
      }
      return parDefault;
    }

    public double GetPropertyDouble(string parName, double parDefault)
    {
      double res;

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if ((string.Compare(list[i].name, parName, true) == 0) && (list[i].propertyType == JsonItem.PropertyType.Number))
          {
            try
            {
              // Commas become dots before parsing with en-us, so "2,5" reads as 2.5, while
              // "1,000.5" becomes "1.000.5", fails, and gives the default.
              string s = list[i].valueString.Replace(",", ".");
              CultureInfo ci = new CultureInfo("en-us");
              res = double.Parse(s, ci);
            }
            catch
            {
              break;
            }
            return res;
          }
        }
      }
      return parDefault;
    }

    /// <summary>
    /// A matching Bool child gives true only for "true" in any letter case, and false for anything
    /// else. The default is used only when no such child exists.
    /// </summary>
    public bool GetPropertyBool(string parName, bool parDefault)
    {
      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if ((string.Compare(list[i].name, parName, true) == 0) && (list[i].propertyType == JsonItem.PropertyType.Bool))
          {
            if (string.Compare(list[i].valueString,"true",true) == 0)
            {
              return true;
            }
            return false;
          }
        }
      }
      return parDefault;
    }

    public JsonItem GetPropertySubJson(string parName)
    {
      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if ((string.Compare(list[i].name, parName, true) == 0) && (list[i].jsonItemType == JsonItem.JsonItemType.Collection))
          {
            return list[i];
          }
        }
      }
      return null;
    }

    /// <summary>
    /// Counts only collection children, skipping properties and arrays.
    /// </summary>
    public int GetPropertySubJsonCount()
    {
      int count = 0;

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if (list[i].jsonItemType == JsonItem.JsonItemType.Collection)
          {
            count++;
          }

        }
      }
      return count;
    }

    /// <summary>
    /// The index counts collections only: with children [property, collection A, array, collection
    /// B], index 1 returns B.
    /// </summary>
    public JsonItem GetPropertySubJsonByIndex(int parIndex)
    {
      int count = 0;

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if (list[i].jsonItemType == JsonItem.JsonItemType.Collection)
          {
            if (count == parIndex)
            {
              return list[i];
            }
            count++;
          }
        }
      }
      return null;
    }


    public JsonItem GetPropertyArray(string parName)
    {
      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          if ((string.Compare(list[i].name, parName, true) == 0) && (list[i].jsonItemType == JsonItemType.Array))
          {
            return list[i];
          }
        }
      }
      return null;
    }

    /// <summary>
    /// Non-array nodes report 0 even when they have children.
    /// </summary>
    public int GetArrayCount()
    {
      if (jsonItemType == JsonItem.JsonItemType.Array)
      {
        if (list != null)
        {
          return list.Count;
        }
        return 0;
      }
      return 0;
    }

    /// <summary>
    /// Returns null when the index is past the end or the element is not a collection.
    /// </summary>
    public JsonItem GetArrayItemAsCollection(int parIndex)
    {
      if (list != null)
      {
        if ((parIndex < list.Count) && (list[parIndex].jsonItemType == JsonItem.JsonItemType.Collection))
        {
          return list[parIndex];
        }
      }
      return null;
    }

    public string GetArrayItemAsString(int parIndex)
    {
      if (list != null)
      {
        if ((parIndex < list.Count) && (list[parIndex].jsonItemType == JsonItem.JsonItemType.Property) &&
            (list[parIndex].propertyType == JsonItem.PropertyType.String))
        {
          return list[parIndex].valueString;
        }
      }
      return null;
    }

    /// <summary>
    /// Marks the node as a string property holding parText; jsonItemType is left as it was.
    /// </summary>
    public void ParseSetValueText(string parText)
    {
      valueString = parText;
      propertyType = JsonItem.PropertyType.String;
    }



    /// <summary>
    /// Null is ignored. The list is created on first use, duplicates are not checked, and
    /// masterItem is not set on the child.
    /// </summary>
    public void AddItem(JsonItem parItem)
    {
      if (parItem != null)
      {
        if (list == null)
        {
          list = new List<JsonItem>();
        }
        list.Add(parItem);
      }
    }


    public string ToJsonString()
    {
      return ToJsonString(false, 2);
    }


    public string ToJsonString(bool parFormatBrackets, byte parTabSize)
    {
      StringBuilder sb = new StringBuilder();

      // Tab sizes outside 2 to 6 fall back to 2; for example, 8 becomes 2.
      if ((parTabSize < 2) || (parTabSize > 6))
      {
        parTabSize = 2;
      }
      ToJsonString(sb, 0, false, true, parFormatBrackets, parTabSize);

      return sb.ToString();
    }


    /// <summary>
    /// Recursive writer for one node and its subtree. parInArray means this node is an array
    /// element, so no name is written and scalars stay on one line separated by ", ". parLastItem
    /// suppresses the trailing comma. parFormatBrackets keeps a named collection's "{" on the same
    /// line as its name. For an unnamed root holding a = 1 and b = [1, 2], the output is "{", then
    /// "a": 1, then "b": [1, 2], then "}", with the inner lines indented one level.
    /// </summary>
    public void ToJsonString(StringBuilder parText, int parTab, bool parInArray, bool parLastItem, bool parFormatBrackets, byte parTabSize)
    {
      int newTab = parTab;
      bool inArray = false;

      tabSize = parTabSize;

      switch (jsonItemType)
      {
        // ---------- collection
        case JsonItem.JsonItemType.Collection:
          if (!parInArray)
          {
            if (!string.IsNullOrEmpty(name))
            {
              AddTab(parText, parTab);
              parText.Append('\"');
              parText.Append(name);
              parText.Append('\"');
              parText.Append(": ");
              if (!parFormatBrackets)
              {
                parText.Append(Environment.NewLine);
              }
            }
          }
          else
          {
            // A collection inside an array starts on its own line after the "[" or the preceding
            // ", ".
            parText.Append(Environment.NewLine);
          }
          if (!parFormatBrackets)
          {
            AddTab(parText, parTab);
          }
          parText.Append("{");
          parText.Append(Environment.NewLine);
          // Children of a collection are indented one level deeper than its braces.
          newTab = parTab + 1;
          break;

        // ---------- normal property
        case JsonItem.JsonItemType.Property:
          if (!parInArray)
          {
            AddTab(parText, parTab);
            parText.Append('\"');
            parText.Append(name);
            parText.Append('\"');
            parText.Append(": ");
          }

          switch (propertyType)
          {
            case JsonItem.PropertyType.String:
              parText.Append('\"');
              // Backslash is replaced first so the backslashes inserted for quotes, newlines,
              // returns and tabs are not doubled afterwards.
              parText.Append(valueString.Replace("\\", "\\\\").Replace("\"", "\\\"").Replace("\n", "\\n").Replace("\r", "\\r").Replace("\t", "\\t"));
              parText.Append('\"');
              break;

            case JsonItem.PropertyType.Number:
              // Number and Bool values are written as stored, without quotes.
              parText.Append(valueString);
              break;

            case JsonItem.PropertyType.Bool:
              parText.Append(valueString);
              break;

            case JsonItem.PropertyType.Null:
              parText.Append("null");
              break;
          }
          if (!parInArray)
          {
            if (!parLastItem)
            {
              parText.Append(',');
            }
            parText.Append(Environment.NewLine);
          }
          else
          {
            if (!parLastItem)
            {
              parText.Append(", ");
            }
          }
          break;

        // ---------- array
        case JsonItem.JsonItemType.Array:
          AddTab(parText, parTab);
          parText.Append('\"');
          parText.Append(name);
          parText.Append('\"');
          parText.Append(": [");
          // Children are flagged as array elements so scalar elements print inline, as in [1, 2].
          inArray = true;
          newTab = parTab + 1;
          break;
      }

      // ---------- subitems
      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          bool lastItem = false;

          // Only the final child gets lastItem = true, which is what keeps the comma off the last
          // entry.
          if (i + 1 == list.Count)
          {
            lastItem = true;
          }

          list[i].ToJsonString(parText, newTab, inArray, lastItem, parFormatBrackets, parTabSize);
        }
      }

      switch (jsonItemType)
      {
        case Common.JsonItem.JsonItemType.Collection:
          AddTab(parText, parTab);
          parText.Append("}");
          if (!parInArray)
          {
            if (!parLastItem)
            {
              parText.Append(",");
            }
            parText.Append(Environment.NewLine);
          }
          else
          {
            if (!parLastItem)
            {
              parText.Append(", ");
            }
            else
            {
              // For the last collection in an array, this indents at the array's own level (parTab
              // - 1) so the following "]" lines up with the array's name.
              parText.Append(Environment.NewLine);
              AddTab(parText, parTab - 1);
            }
          }
          break;

        // ---------- normal property
        case JsonItem.JsonItemType.Property:
          break;

        // ---------- array
        case JsonItem.JsonItemType.Array:
          // The array closes straight after its last element, with ", " if more siblings follow,
          // and always ends the line.
          parText.Append("]");
          if (!parLastItem)
          {
            parText.Append(", ");
          }
          parText.Append(Environment.NewLine);
          break;
      }
    }


    /// <summary>
    /// Writes parTab * tabSize spaces: level 2 with tab size 2 gives 4 spaces. Zero or negative
    /// levels write nothing.
    /// </summary>
    private void AddTab(StringBuilder parText, int parTab)
    {
      if (parText != null)
      {
        if (parTab > 0)
        {
          for (int i = 0; i < (parTab * this.tabSize); i++)
          {
            parText.Append(" ");
          }
        }
      }
    }


    /// <summary>
    /// Serialises with the default layout and writes the whole file as UTF-8, returning false on
    /// any exception.
    /// </summary>
    public bool WriteToFile(string parFileName)
    {
      string s = ToJsonString();

      try
      {
        System.IO.File.WriteAllText(parFileName, s, Encoding.UTF8);
        return true;
      }
      catch
      {
        return false;
      }
    }


    /// <summary>
    /// Declared with new, so it hides object.ToString: only calls through a JsonItem-typed
    /// reference reach it.
    /// </summary>
    public new string ToString()
    {
      StringBuilder sb = new StringBuilder();

      if (propertyType != JsonItem.PropertyType.Nothing)
      {
        sb.Append(name);
        sb.Append(" (" + propertyType.ToString() + ") = ");

        switch (propertyType)
        {
          case Common.JsonItem.PropertyType.String:
            sb.Append(valueString);
            break;

          case Common.JsonItem.PropertyType.Number:
            sb.Append(valueString);
            break;

          case Common.JsonItem.PropertyType.Null:
            sb.Append("null");
            break;

          case Common.JsonItem.PropertyType.Bool:
            sb.Append(valueString);
            break;
        }
      }

      if (list != null)
      {
        if (sb.Length > 0)
        {
          sb.Append(Environment.NewLine);
        }
        sb.Append("Size = ");
        sb.Append(list.Count);
      }

      return sb.ToString();
    }

    public void DebugOut(string parText)
    {
      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          list[i].DebugOut(parText + "  ");
        }
      }
    }


    /// <summary>
    /// Each level adds two spaces. Property lines show the name, type and raw value, and container
    /// lines show only their kind and name.
    /// </summary>
    public void DebugOut(int parTab, StringBuilder parStringBuilder)
    {
      parStringBuilder.Append(MakeSpace(parTab));
      switch (jsonItemType)
      {
        case JsonItem.JsonItemType.Collection:
          parStringBuilder.Append("Collection: ");
          if (!string.IsNullOrEmpty(name))
          {
            parStringBuilder.Append(name);
            parStringBuilder.Append(" = ");
          }
          break;

        case JsonItem.JsonItemType.Array:
          parStringBuilder.Append("Array: ");
          if (!string.IsNullOrEmpty(name))
          {
            parStringBuilder.Append(name);
            parStringBuilder.Append(" = ");
          }
          else
          {
            if (jsonType == Common.JsonItem.JsonType.Array)
            {
              parStringBuilder.Append("... = ");
            }
          }
          break;

        case JsonItem.JsonItemType.Property:
          parStringBuilder.Append("Property: ");
          parStringBuilder.Append(name);
          parStringBuilder.Append(" (");
          parStringBuilder.Append(propertyType.ToString());
          parStringBuilder.Append(") = ");
          parStringBuilder.Append(valueString);
          break;
      }
      parStringBuilder.Append(Environment.NewLine);

      if (list != null)
      {
        for (int i = 0; i < list.Count; i++)
        {
          list[i].DebugOut(parTab + 2, parStringBuilder);
        }
      }
    }

    public string MakeSpace(int count)
    {
      StringBuilder stringBuilder = new StringBuilder();
      for (int i = 0; i < count; i++)
      {
        stringBuilder.Append(" ");
      }
      return stringBuilder.ToString();
    }
  }
}
