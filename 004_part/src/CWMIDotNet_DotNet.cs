/*
 * Reads single hardware identification values through WMI: the BIOS serial number and the computer
 * model. Each value comes from the first instance of the named class, trimmed.
 */
using System;
using System.Management;

class CWMIDotNet_DotNet
{
    /// <summary>
    /// Only the first instance is used. If the class has no instances, false is returned and outVal
    /// keeps its prior value. Any exception, including a null property value failing on ToString,
    /// also yields false.
    /// </summary>
    private bool getSinglePropFromClass(string propName, string className, 
                                        ref string outVal)
    {
        try
        {
            ManagementClass wmiClass = new ManagementClass( className);
            foreach(ManagementObject instance in wmiClass.GetInstances())
            {
                outVal = instance.GetPropertyValue( propName).ToString().Trim();
                return true;
            }
        }catch(Exception ){}

        return false;
    }

    
    
    public bool getWin32_BIOS__SerialNumber(ref string rSerial)
    {
        return getSinglePropFromClass("SerialNumber", "Win32_BIOS", ref rSerial);
    }

    public bool getWin32_ComputerSystem__Model(ref string rModel)
    {
        return getSinglePropFromClass("Model", "Win32_ComputerSystem", ref rModel);
    }
}
