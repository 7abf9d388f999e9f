/*
 * Records one entry per checked update step, a component name and whether it succeeded, in the
 * order added, and renders them as a report or a one-line summary.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace UpdateTool
{
	public class UpdateResultItem
	{
	    #region public attributes

        public String name = String.Empty;	
        public bool result = false;
        #endregion
        
        public UpdateResultItem(String parName, bool parResult)
        {
	        name = parName;
	        result = parResult;
        }

	}
	
    public class UpdateResult
    {
    	#region private attributes
    	
    	private List<UpdateResultItem> data = new List<UpdateResultItem>();

	    #endregion
	
	    #region public methods
	
	    #endregion
	
	    public UpdateResult()
	    {
	    
	    }
	
	    public void Add(String parName, bool parResult)
	    {
	        UpdateResultItem item = new UpdateResultItem(parName, parResult);
	        data.Add(item);
	    }
	
	    public void Clear()	
	    {
	    	data.Clear();
	    }
           
    	/// <summary>
    	/// Returns "No update" for an empty list; otherwise it writes a count line and one line per
    	/// entry with the name through StringUtil.AddSpace width 26 and OK or Error.
    	/// </summary>
    	public String GetResult()
    	{
	        if (data.Count == 0)
	       	{
    	        return "No update";	
       		}
       		
    		StringBuilder sb = new StringBuilder();

	        sb.Append("Number of updates ");
    	    sb.Append(data.Count);
        	sb.Append(System.Environment.NewLine);
        
    	    for (int i=0; i<data.Count; i++)
        	{
            	sb.Append("  ");
	            sb.Append(StringUtil.AddSpace(data[i].name, 26));
        	    sb.Append(" - ");
	            if (data[i].result)
    	        {
        	        sb.Append("OK");
	            }
    	        else
        	    {
	                sb.Append("Error");
    	        }
                sb.Append(System.Environment.NewLine);
        	}
        		
            return sb.ToString();
       	}
       	
    	/// <summary>
    	/// Counts successful entries against all entries, so three successes out of four give "3/4
    	/// components successfully updated" and an empty list gives "0/0"; duplicate names count
    	/// separately.
    	/// </summary>
    	public String GetResultLine()
    	{
    		int num = 0;
    		
	        for (int i=0; i<data.Count; i++)
        	{
	          	if (data[i].result)
    	        {
    	        	num++;
    	        }
        	}
        	
        	return num.ToString()+"/"+data.Count.ToString()+" components successfully updated";
    	}
   }
}
