/*
 * Keeps a process-wide registry of connection pools and hands out connections from them. Each pool
 * is keyed by the connection string plus its string-valued properties. Acquire builds the key and
 * looks up a pool without locking; under SyncRoot it rechecks and creates a pool when the merged
 * properties enable pooling. The map is never edited in place but replaced by a copy, so unlocked
 * readers see either the old or the new map. When no pool applies, a standalone PooledS3Connection
 * is built, configured from the parsed properties and opened. ReleaseConn returns a connection to
 * the pool it is bound to, or closes it.
 */
using EvdeFen.Sql;
using System;
namespace SqlNormalization
{
  internal class PoolManager : EvdeFen.Sql.IConnectionPool
  {
    /// <summary>
    /// Set through Configure. When present, it is handed to each new pool and builds standalone
    /// connections in place of the plain constructor.
    /// </summary>
    private StatementFactoryBase statementFactory = null;

    private IRecordSink recordSink = null;

    /// <summary>
    /// All callers share one instance created at type initialization.
    /// </summary>
    public static PoolManager GetInstance()
    {
      return Instance;
    }

    public static PoolManager Configure(StatementFactoryBase factory)
    {
      lock (SyncRoot)
      {
        Instance.statementFactory = factory;
      }
      return Instance;
    }

    public PoolManager()
    {
      
    }

    private static readonly String UsePoolingKey = "useconnectionpooling";
    private static readonly PoolManager Instance = new PoolManager();
    private static readonly Object SyncRoot = new Object();
    /// <summary>
    /// Static, and replaced wholesale by writers rather than changed after it is assigned.
    /// </summary>
    private static KeyedMap<String, ConnectionPool4> pools = new KeyedMap<string, ConnectionPool4>();

    public ConnectionPool4 FindPool(string s)
    {
      ConnectionPool4 found = null;
      if (s != null && pools.ContainsKey(s))
        found = pools.v(s);
      return found;
    }

    public IDataConnection Acquire(string displayName, string connectionString)
    {
      return Acquire(displayName, connectionString, (PropertyBag)null);
    }

    public IDataConnection Acquire(string displayName, string connectionString, PropertyBag properties)
    {
      return this.AcquireInternal(displayName, connectionString, properties, (PropertyBag)null);
    }

    public IDataConnection AcquireInternal(string displayName, string connectionString, PropertyBag properties, PropertyBag extraProperties)
    {
      // The key is computed first so the unlocked fast path can skip parsing the connection
      // string.
      String key = BuildPoolKey(connectionString, properties);
      ConnectionPool4 pool = null;

      if (pools.ContainsKey(key))
        pool = pools.v(key);
      else {
        lock (SyncRoot) {
          // Second check inside the lock, since another thread may have added the pool between the
          // first check and taking SyncRoot.
          if (pools.ContainsKey(key))
            pool = pools.v(key);
          else {
            PropertyBag connectionProperties = ParseProperties(connectionString);
            connectionProperties = MergeProperties(connectionProperties, properties);

            // If Qc over useconnectionpooling yields false, no pool is stored. Every later Acquire
            // with that key then parses again and builds a standalone connection.
            bool enabled = StringHelper.Qc((String)connectionProperties.I(UsePoolingKey),false);
            if (enabled) {
              pool = new ConnectionPool4(displayName, key, connectionString, connectionProperties);
              if (statementFactory != null)
                pool.e(statementFactory);
              if(recordSink != null)
                pool.L(recordSink);
              KeyedMap<string, ConnectionPool4> tmp = new KeyedMap<string, ConnectionPool4>();
              IValueHolder h = pools.f();
              while (h.pr()) {
                string s = (string)h.pE();
                tmp.v(s, pools.v(s));
              }

              //add the pool
              tmp.v(key, pool);
              pools = tmp;
              // G is called only after the new map has been assigned to pools.
              pool.G();
            }
          }
        }
      } 

      LogOptions logger = null;
      // A LogOptions passed under _logsinkevent is applied to whichever connection is returned.
      // Underscore names are left out of the pool key, so this value can differ per call.
      if (properties != null && properties.ContainsKey("_logsinkevent")) {
        Object sinkEvent = properties.I("_logsinkevent");
        if (sinkEvent != null && sinkEvent is LogOptions) {
          logger = (LogOptions)sinkEvent;
        }
      }

      if (pool == null) {
        PropertyBag connectionProperties = ParseProperties(connectionString);
        connectionProperties = MergeProperties(connectionProperties, properties);
        PooledS3Connection res = null;
        if (statementFactory == null)
          res = new PooledS3Connection(displayName);
        else
          res = statementFactory.XE(displayName);
        if (logger != null)
          res.SetTransactionState(logger);
        res.SetConnectionString(connectionString);
        res.SetCatalogOverride(key);
        // The flag is looked up by its lowercased name, driverconfigonly.
        bool enabled = StringHelper.Qc((String)connectionProperties.I("DriverConfigOnly".ToLower()), false);
        if (enabled) {
          res.GetSettings().W(true);
        }
        // Every merged property is copied onto the connection before extraProperties are set and
        // before Open.
        IValueHolder names = connectionProperties.y();
        while (names.pr()) {
          string name = (string)names.pE();
          object val = connectionProperties.I(name);
          res.SetProperty(name, val);
        }
        res.SetConnectionProperties(extraProperties);
        if (statementFactory != null)
          statementFactory.Xr(res);
        res.Open();
        return res;
      }

      PooledS3Connection dataConnection = null;
      // When K() reports true, the pool is not asked for a connection and Acquire starts over,
      // dropping extraProperties. When K() is false and e() returns null, null is returned.
      if (!pool.K())
        dataConnection = pool.e();

      if (dataConnection == null && pool.K())
        return this.AcquireInternal(displayName, connectionString, properties, (PropertyBag)null);

      //try to set logger again incase it is being re-used for a subsequent query
      if (logger != null && dataConnection != null)
        dataConnection.SetTransactionState(logger);
      return dataConnection;
    }

    /// <summary>
    /// A null argument is ignored; an object of another connection type makes the cast throw
    /// InvalidCastException.
    /// </summary>
    public void ReleaseConn(IDataConnection idataconnection)
    {
      PooledS3Connection connection = (PooledS3Connection)idataconnection;
      if (connection == null)
        return;
      ConnectionPool4 owningPool = connection.BuildTokenStore();
      if (owningPool != null)
        owningPool.K(connection);
      else
        connection.Close2();
    }

    public void ClearAll()
    {
      lock (pools)
      {
        IValueHolder h = pools.f();
        while (h.pr())
        {
          string key = (string)h.pE();
          ClearPool(key);
        }
      }
    }

    /// <summary>
    /// Removes the pool from a copied map before calling c on it, so new Acquire calls no longer
    /// find it; a null or unknown key does nothing.
    /// </summary>
    public void ClearPool(string key)
    {
      if (key == null)
        return;
      lock (SyncRoot)
      {
        if (!pools.ContainsKey(key))
          return;
        ConnectionPool4 pool = pools.v(key);
        KeyedMap<string, ConnectionPool4> tmp = new KeyedMap<string, ConnectionPool4>();
        IValueHolder h = pools.f();
        while (h.pr())
        {
          string s = (string)h.pE();
          if (!s.Equals(key))
            tmp.v(s, pools.v(s));
        }
        pools = tmp;
        pool.c();
      }
    }


    /// <summary>
    /// With no properties, the key is the connection string itself. Otherwise, each property with a
    /// non-empty string value and a name not starting with an underscore feeds its name and value
    /// to the builder, whose result is appended. For example, "Server=x" with user "u" and an
    /// _logsinkevent object adds only user and u.
    /// </summary>
    private static string BuildPoolKey(String connectionString, PropertyBag properties)
    {
      if (properties == null || properties.P() == 0)
      {
        return connectionString;
      }
      else
      {
        KeyBuilder buf = new KeyBuilder();
        IValueHolder s = properties.y();
        while (s.pr())
        {
          string name = (String)s.pE();
          object value = properties.I(name);
          if (value == null || "".Equals(value) || name.StartsWith("_"))
          {
            continue;
          }
          if (value is String)
          {
            buf.P(name);
            buf.P((String)value);
          }
        }
        return connectionString + buf.P();
      }
    }

    /// <summary>
    /// Values already in the originals win: an override name is added only when it is absent. With
    /// null overrides, the originals are returned as they are.
    /// </summary>
    private PropertyBag MergeProperties(PropertyBag originalProperties, PropertyBag overrideproperties)
    {
      if (overrideproperties == null)
        return originalProperties;

      IValueHolder s = overrideproperties.y();
      PropertyBag namev = new PropertyBag(originalProperties);
      while (s.pr())
      {
        String name = (String)s.pE();
        if (!originalProperties.ContainsKey(name))
        {
          namev.H(name, overrideproperties.I(name));
          continue;
        }
      }
      return namev;
    }

    /// <summary>
    /// Spaces are stripped from each name, so "Proxy Server" becomes "ProxyServer".
    /// </summary>
    private static PropertyBag ParseProperties(string connectionString)
    {
      PropertyBag result = new PropertyBag();
      PropertyBag properties = ConnectionHelpers.ParseSettingsMapFiltered(connectionString, true);
      IValueHolder s = properties.y();
      while (s.pr())
      {
        string name = (string)s.pE();
        object val = properties.I(name);
        name = name.Replace(" ", string.Empty);
        result.H(name, val);
      }

      return result;
    }
  }
}
