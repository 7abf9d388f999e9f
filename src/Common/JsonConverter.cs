/*
 * Turns JSON text into a tree of JsonItem nodes by scanning one character at a time through a
 * small state machine kept in instance fields. Parse returns as soon as the outermost object or
 * array closes, and through its ref argument hands back the text after that closing bracket, so a
 * caller can loop over several values in one string. If the text ends first, the partial tree and
 * the mode stay in the fields and the next Parse call continues from them. Clear drops that state.
 * Unquoted values are typed by FinishActualPropertyItem, and quoted ones go to
 * JsonItem.ParseSetValueText.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Common
{
    /// <summary>
    /// Each instance holds one parse in progress in its fields, so separate text streams need
    /// separate instances.
    /// </summary>
    public class JsonConverter
    {
        /// <summary>
        /// Where the scanner stands inside the current token; each character is interpreted
        /// according to it.
        /// </summary>
        enum ModeType
        {
            /// <summary>
            /// Between tokens; set after each finished value, comma, line break or opening brace.
            /// </summary>
            Nothing,
            Item,
            /// <summary>
            /// Inside the quotes of a property name, with text collecting the name.
            /// </summary>
            PropertyStart,
            /// <summary>
            /// After the name's closing quote, waiting for ':'; actualItem already holds the named
            /// property.
            /// </summary>
            PropertyEnd,
            /// <summary>
            /// After ':' and before the value's first character.
            /// </summary>
            PropertyEqual,
            /// <summary>
            /// Inside a quoted value, where braces, brackets, commas, colons and line breaks are
            /// collected as text.
            /// </summary>
            ValueStartString,
            /// <summary>
            /// Inside an unquoted value such as a number, true, false or null; ended by ',', '{',
            /// '}' or a line break.
            /// </summary>
            ValueStart,
            ValueEnd,
            /// <summary>
            /// Just after '[' turned a property into an array, before its first element.
            /// </summary>
            ArrayStart,
            ArrayEnd
        }

        /// <summary>
        /// Survives between Parse calls, like the other fields, until a value completes or Clear
        /// runs.
        /// </summary>
        ModeType mode;
        /// <summary>
        /// Root of the tree under construction; handed out and reset when its closing bracket
        /// arrives.
        /// </summary>
        JsonItem jsonItem;
        /// <summary>
        /// Current object or array that new properties are created under; it climbs through
        /// masterItem when a bracket closes.
        /// </summary>
        JsonItem nodeItem;
        /// <summary>
        /// Property currently receiving its name or value.
        /// </summary>
        JsonItem actualItem;
        /// <summary>
        /// Buffer for the current name or value; null means nothing has been collected yet, which
        /// several branches test to tell "no text" from "empty text".
        /// </summary>
        StringBuilder text;

        /// <summary>
        /// Needed before parsing unrelated text when an earlier call ran out of input or threw,
        /// since either leaves an unfinished tree in the fields.
        /// </summary>
        public void Clear()
        {
            jsonItem = null;
            nodeItem = null;
            actualItem = null;
            mode = ModeType.Nothing;
            text = null;
        }

        /// <summary>
        /// Returns the first complete top-level value and rewrites parText to the unread rest, e.g.
        /// {"a":1}{"b":2} yields the object holding a and leaves parText as {"b":2}. With no
        /// complete value, parText becomes empty and null is returned while the partial state is
        /// kept. Null or empty input returns null without touching state.
        /// </summary>
        public JsonItem Parse(ref string parText)
        {
            if (string.IsNullOrEmpty(parText))
            {
                return null;
            }

            // Any exception ends the call with null and leaves parText and the fields as they were
            // at that point.
            try
            {
                char[] chars = parText.ToCharArray();
                for (int i = 0; i < chars.Length; i++)
                {
                    switch (chars[i])
                    {
                        // Inside quotes a line break is kept as text; otherwise it ends an
                        // unquoted value and drops any other mode back to Nothing.
                        case '\n':
                        case '\r':
                            {
                                if (mode == ModeType.ValueStartString)
                                {
                                    if (text != null)
                                    {
                                        text.Append(chars[i]);
                                    }
                                    continue;
                                }

                                if (actualItem != null && mode == ModeType.ValueStart)
                                {
                                    FinishActualPropertyItem(actualItem, text);
                                    text = null;
                                }
                                mode = ModeType.Nothing;
                                continue;
                            }

                        // Outside quotes a brace opens an object: the root on first use, the
                        // waiting property after "key":, or otherwise a new collection under the
                        // current node, e.g. an object inside an array.
                        case '{':
                            {
                                // Braces inside a quoted value are collected as text, whether
                                // single or doubled.
                                if (mode == ModeType.ValueStartString)
                                {
                                    // dvojite zlozene zavorky zde pokracujou
                                    if (i > 0 && chars[i - 1] == '{' || i < chars.Length - 1 && chars[i + 1] == '{')
                                    {
                                        if (text == null)
                                        {
                                            text = new StringBuilder();
                                        }
                                        text.Append(chars[i]);
                                        continue;
                                    }

                                    if (text == null)
                                    {
                                        text = new StringBuilder();
                                    }
                                    text.Append(chars[i]);
                                    continue;
                                }

                                // An unquoted value directly before the brace is finished first.
                                if (mode == ModeType.ValueStart)
                                {
                                    FinishActualPropertyItem(actualItem, text);
                                    text = null;
                                }

                                if (jsonItem == null)
                                {
                                    jsonItem = new JsonItem();
                                    nodeItem = jsonItem;
                                }
                                else
                                {
                                    // A property waiting after ':' becomes the new object, so in
                                    // "a":{...} the members are created under a.
                                    if (actualItem != null)
                                    {
                                        actualItem.jsonItemType = JsonItem.JsonItemType.Collection;
                                        nodeItem = actualItem;
                                        actualItem = null;
                                    }
                                    else
                                    {
                                        // No waiting property, e.g. after a comma in an array:
                                        // create a collection under the current node, named by any
                                        // collected text.
                                        JsonItem masterItem = nodeItem;
                                        nodeItem = new JsonItem(masterItem, JsonItem.JsonItemType.Collection);
                                        if (text != null)
                                        {
                                            nodeItem.name = text.ToString();
                                            text = null;
                                        }
                                    }
                                }

                                mode = ModeType.Nothing;
                                continue;
                            }
                        // Outside quotes it finishes a pending unquoted value and closes the
                        // current object.
                        case '}':
                            {
                                if (mode == ModeType.ValueStartString)
                                {
                                    // dvojite zlozene zavorky zde pokracujou
                                    if (i > 0 && chars[i - 1] == '}' || i < chars.Length - 1 && chars[i + 1] == '}')
                                    {
                                        if (text == null)
                                        {
                                            text = new StringBuilder();
                                        }
                                        text.Append(chars[i]);
                                        continue;
                                    }

                                    if (text == null)
                                    {
                                        text = new StringBuilder();
                                    }
                                    text.Append(chars[i]);
                                    continue;
                                }

                                if (actualItem != null && mode == ModeType.ValueStart)
                                {
                                    FinishActualPropertyItem(actualItem, text);
                                    text = null;
                                    mode = ModeType.Nothing;
                                }

                                // A '}' seen before any '{' is skipped.
                                if (nodeItem == null)
                                {
                                    continue;
                                }

                                // A nested object climbs to its parent and clears actualItem, so
                                // following characters are not applied to the closed object's last
                                // property.
                                if (nodeItem.masterItem != null)
                                {
                                    nodeItem = nodeItem.masterItem;
                                    actualItem = null;
                                    continue;
                                }

                                // The root object closed: keep the text after this brace for the
                                // next call, reset all state and return the finished tree.
                                if (i + 1 < chars.Length)
                                {
                                    parText = parText.Substring(i + 1);
                                }
                                else
                                {
                                    parText = string.Empty;
                                }

                                JsonItem returnItem = jsonItem;
                                jsonItem = null;
                                nodeItem = null;
                                actualItem = null;
                                mode = ModeType.Nothing;
                                text = null;
                                return returnItem;
                            }

                        case '\"':
                            {
                                switch (mode)
                                {
                                    case ModeType.Nothing:
                                        {
                                            // Quotes before the first bracket are ignored.
                                            if (nodeItem == null)
                                            {
                                                continue;
                                            }

                                            // In an array a quote opens a string element, which is
                                            // created at once; in an object it opens a property
                                            // name.
                                            if (nodeItem.jsonItemType == JsonItem.JsonItemType.Array)
                                            {
                                                mode = ModeType.ValueStartString;
                                                actualItem = new JsonItem(nodeItem, JsonItem.JsonItemType.Property);
                                            }
                                            else
                                            {
                                                mode = ModeType.PropertyStart;
                                            }
                                            // A non-null empty buffer is started here, so names
                                            // and array strings keep leading spaces, and a closing
                                            // quote right away gives an empty text.
                                            text = new StringBuilder();
                                            continue;
                                        }
                                    // Closing quote of the name: the property is created under the
                                    // current node with the collected name and receives its value
                                    // later.
                                    case ModeType.PropertyStart:
                                        {
                                            mode = ModeType.PropertyEnd;
                                            actualItem = new JsonItem(nodeItem, JsonItem.JsonItemType.Property);
                                            if (text != null)
                                            {
                                                actualItem.name = text.ToString();
                                            }
                                            text = null;
                                            continue;
                                        }

                                    // Opening quote of a value after ':'; no buffer exists yet, so
                                    // the block at the end starts one at the first non-space
                                    // character.
                                    case ModeType.PropertyEqual:
                                        {
                                            mode = ModeType.ValueStartString;
                                            continue;
                                        }
                                    case ModeType.ValueStartString:
                                        {
                                            // No buffer means only spaces followed the opening
                                            // quote, so "a": "" or "a": "  " both give an empty
                                            // value.
                                            if (text == null)
                                            {
                                                mode = ModeType.Nothing;
                                                actualItem.ParseSetValueText(string.Empty);
                                            }
                                            else
                                            {
                                                // A quote right after an odd number of
                                                // backslashes is an escaped quote: the last
                                                // backslash is replaced by the quote character and
                                                // the string goes on.
                                                int backslashes = 0;
                                                while (backslashes < text.Length && text[text.Length - 1 - backslashes] == '\\') backslashes++;
                                                if (backslashes % 2 == 1)
                                                {
                                                    text.Remove(text.Length - 1, 1);
                                                    text.Append('\"');
                                                    continue;
                                                }
                                                mode = ModeType.Nothing;
                                                actualItem.ParseSetValueText(text.ToString());
                                            }

                                            text = null;
                                            continue;
                                        }

                                    // The first element of a nested array is a string: create its
                                    // element item and read it as a quoted value.
                                    case ModeType.ArrayStart:
                                        {
                                            mode = ModeType.ValueStartString;
                                            if (actualItem == null && nodeItem.jsonItemType == JsonItem.JsonItemType.Array)
                                            {
                                                actualItem = new JsonItem(nodeItem, JsonItem.JsonItemType.Property);
                                            }
                                            continue;
                                        }
                                }
                                continue;
                            }
                        // Outside quotes a colon matters only after a property name, where it
                        // switches to waiting for the value; elsewhere it is dropped.
                        case ':':
                            {
                                if (mode == ModeType.ValueStartString)
                                {
                                    if (text == null)
                                    {
                                        text = new StringBuilder();
                                    }
                                    text.Append(chars[i]);
                                    continue;
                                }

                                if (mode == ModeType.PropertyEnd)
                                {
                                    mode = ModeType.PropertyEqual;
                                }

                                continue;
                            }
                        // Finishes a pending unquoted value, then returns to Nothing for the next
                        // name or element.
                        case ',':
                            {
                                if (mode == ModeType.ValueStartString)
                                {
                                    if (text == null)
                                    {
                                        text = new StringBuilder();
                                    }
                                    text.Append(chars[i]);
                                    continue;
                                }

                                if (text != null && actualItem != null && mode == ModeType.ValueStart)
                                {
                                    FinishActualPropertyItem(actualItem, text);
                                }
                                text = null;
                                actualItem = null;
                                mode = ModeType.Nothing;
                                continue;
                            }
                        // Inside a quoted value the bracket is kept as text.
                        // Outside quotes, '[' starts a new root array when none is being built.
                        // After "key": it turns that property into an array and makes it the
                        // current node; inside an array it starts a new array element.
                        case '[':
                            {
                                if (mode == ModeType.ValueStartString)
                                {
                                    if (text == null)
                                    {
                                        text = new StringBuilder();
                                    }
                                    text.Append(chars[i]);
                                    continue;
                                }
                                if (jsonItem == null)
                                {
                                    jsonItem = new JsonItem();
                                    jsonItem.jsonType = JsonItem.JsonType.Array;
                                    nodeItem = jsonItem;
                                    nodeItem.jsonItemType = JsonItem.JsonItemType.Array;
                                    continue;
                                }

                                mode = ModeType.ArrayStart;
                                if (actualItem == null)
                                {
                                    actualItem = new JsonItem(nodeItem, JsonItem.JsonItemType.Property);
                                }
                                actualItem.jsonItemType = JsonItem.JsonItemType.Array;
                                nodeItem = actualItem;
                                actualItem = null;
                                continue;
                            }

                        // Closes an array. A nested one climbs to its parent. The root is returned
                        // only when it was started as an array, with the rest of the text handed
                        // back as for '}'.
                        case ']':
                            {
                                if (mode == ModeType.ValueStartString)
                                {
                                    if (text == null)
                                    {
                                        text = new StringBuilder();
                                    }
                                    text.Append(chars[i]);
                                    continue;
                                }

                                if (actualItem != null && mode == ModeType.ValueStart)
                                {
                                    FinishActualPropertyItem(actualItem, text);
                                    text = null;
                                    mode = ModeType.Nothing;
                                }

                                // A ']' while the current node is not an array is ignored.
                                if (nodeItem == null || nodeItem.jsonItemType != JsonItem.JsonItemType.Array)
                                {
                                    continue;
                                }

                                if (nodeItem.masterItem != null)
                                {
                                    nodeItem = nodeItem.masterItem;
                                    continue;
                                }

                                if (jsonItem.jsonType != JsonItem.JsonType.Array)
                                {
                                    continue;
                                }

                                if (i + 1 < chars.Length)
                                {
                                    parText = parText.Substring(i + 1);
                                }
                                else
                                {
                                    parText = string.Empty;
                                }

                                JsonItem returnItemArray = jsonItem;
                                jsonItem = null;
                                nodeItem = null;
                                actualItem = null;
                                mode = ModeType.Nothing;
                                text = null;
                                return returnItemArray;
                            }
                    }

                    // Only characters the switch does not handle get here, since every case ends
                    // with continue. In an array, a non-space character outside any token starts
                    // an unquoted element such as 1 or true.
                    if (mode == ModeType.Nothing && text == null && chars[i] != ' ' && chars[i] != '\t' && nodeItem != null && nodeItem.jsonItemType == JsonItem.JsonItemType.Array)
                    {
                        mode = ModeType.ValueStart;
                        actualItem = new JsonItem(nodeItem, JsonItem.JsonItemType.Property);
                    }

                    // Collects characters for names and values; until a buffer exists spaces and
                    // tabs are skipped, so leading ones before an unquoted value or after a value's
                    // opening quote are dropped.
                    if (mode == ModeType.PropertyStart || mode == ModeType.PropertyEqual || mode == ModeType.ValueStartString || mode == ModeType.ValueStart || mode == ModeType.ArrayStart)
                    {
                        if (text == null && chars[i] != ' ' && chars[i] != '\t')
                        {
                            // First character of the first element of an unquoted nested array,
                            // e.g. the 1 in "a":[1,2]: create that element's item.
                            if (mode == ModeType.ArrayStart)
                            {
                                mode = ModeType.ValueStart;
                                actualItem = new JsonItem(nodeItem, JsonItem.JsonItemType.Property);
                            }

                            // A first non-space, non-quote character after ':' begins an unquoted
                            // value.
                            if (mode == ModeType.PropertyEqual)
                            {
                                mode = ModeType.ValueStart;
                            }
                            text = new StringBuilder();
                        }
                        if (text != null)
                        {
                            text.Append(chars[i]);
                        }
                    }
                }

            }
            catch
            {
                return null;
            }

            // Text ran out before the outermost value closed: all of it counts as consumed, and
            // the fields keep the partial tree for the next call.
            parText = string.Empty;
            return null;
        }

        /// <summary>
        /// Stores the raw text of an unquoted value and types it by exact, case-sensitive match:
        /// true and false become Bool, null becomes Null, and anything else, e.g. 42, -1.5 or True,
        /// is marked Number. parText must not be null; a null item does nothing.
        /// </summary>
        static void FinishActualPropertyItem(JsonItem parActualItem, StringBuilder parText)
        {
            if (parActualItem != null)
            {
                parActualItem.valueString = parText.ToString();

                switch (parText.ToString())
                {
                    case "true":
                    case "false":
                        parActualItem.propertyType = JsonItem.PropertyType.Bool;
                        break;
                    case "null":
                        parActualItem.propertyType = JsonItem.PropertyType.Null;
                        break;
                    default:
                        parActualItem.propertyType = JsonItem.PropertyType.Number;
                        break;
                }
            }
        }
    }
}
