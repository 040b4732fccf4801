/*
 * Reads saved Z-Wave parameter values from a JSON file and answers lookups per node.
 * ParmWritesList maps a node key, such as a node id written as a string, to a ParmValuesList of
 * parameter values. ZwaveDeviceConfigManager keeps that map in _parmNodes. Callers must call
 * LoadParmWrites before ContainsNode and GetNodeParamsByKey, because until then the map is empty.
 */
using System;
using System.Collections.Generic;
using System.IO;
using HomeSeer.PluginSdk;
using Newtonsoft.Json;

[Serializable]
public class ParmValuesList
{
    public Dictionary<string, int> parm_values = new Dictionary<string, int>();
}

[Serializable]
public class ParmWritesList
{
    public ParmWritesList()
    {
    }

    public ParmWritesList(Dictionary<string, ParmValuesList> nodeMap)
    {
        parm_nodes = nodeMap;
    }

    public Dictionary<string, ParmValuesList> parm_nodes = new Dictionary<string, ParmValuesList>();
}

public class ZwaveDeviceConfigManager
{
    private readonly IHsController _homeSeerSystem;
    private Dictionary<string, ParmValuesList> _parmNodes;

    public ZwaveDeviceConfigManager(IHsController homeSeerSystem)
    {
        _homeSeerSystem = homeSeerSystem;
        _parmNodes = new Dictionary<string, ParmValuesList>();
    }

    /// <summary>
    /// If the file is missing, or reading or parsing it throws, the error is logged and the
    /// previous map stays as it was. A null result or null parm_nodes is replaced with an empty
    /// map.
    /// </summary>
    public void LoadParmWrites()
    {
        try
        {
            //load values from json file
            var filePath = _homeSeerSystem.GetAppPath() + @"/Data/Z-Wave/parameter_values.json";

            if (File.Exists(filePath))
            {
                string json = File.ReadAllText(filePath);

                var jsonSettings = new JsonSerializerSettings();
                jsonSettings.TypeNameHandling = TypeNameHandling.None;
                
                var parms = JsonConvert.DeserializeObject<ParmWritesList>(json, jsonSettings);

                _parmNodes = parms?.parm_nodes;

                if (_parmNodes == null)
                {
                    _parmNodes = new Dictionary<string, ParmValuesList>();
                }
            }
            else
            {
                Console.WriteLine(filePath + @" does not exist");
            }
        }
        catch (Exception e)
        {
            Console.WriteLine(@"Failed to load parameter values from file");
            Console.WriteLine(e.Message);
        }
    }

    internal bool ContainsNode(string nodeKey)
    {
        if (nodeKey == null)
        {
            throw new ArgumentNullException();
        }
        
        if (_parmNodes == null)
        {
            return false;
        }
        
        return _parmNodes.ContainsKey(nodeKey);
    }

    /// <summary>
    /// The dictionary indexer throws KeyNotFoundException for an unknown key, so call ContainsNode
    /// first.
    /// </summary>
    internal ParmValuesList GetNodeParamsByKey(string nodeKey)
    {
        return _parmNodes[nodeKey];
    }
}
