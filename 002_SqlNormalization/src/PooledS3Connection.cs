/*
 * Extends the data connection with the bookkeeping a pool needs: creation and last-use ticks from
 * Clock.K, a retry count, a closed flag and the owning pool. BindPool attaches a connection to its
 * pool and takes the pool's connection string and catalog override. ApplyConfiguration lets the
 * first connection configured for a pool produce a property bag that later ones load instead of
 * reapplying every property. ConnectionPropertyProvider2 answers property lookups by name for a
 * DataConnection, computing a few special names rather than reading them.
 */
using EvdeFen.Sql;
using System;
using System.Collections;

namespace SqlNormalization {
  public class PooledS3Connection : DataConnection, IResettable {
    private int retryCount;
    private long lastUsed;
    private long createdTicks;
    private bool closed;
    private ConnectionPool4 pool;

    public PooledS3Connection(string name) : base(name) {
      createdTicks = Clock.K();
    }

    public override IParameterResolver CreateDefaultOptions() {
      return new DefaultOptions();
    }

    /// <summary>
    /// Returns the flag that CloseInner sets; it starts false.
    /// </summary>
    public bool IsReady() {
      return closed;
    }

    public long GetCreatedTicks() {
      return createdTicks;
    }

    public int GetRetryCount() {
      return retryCount;
    }

    public void SetRetryCount(int count) {
      retryCount = count;
    }

    public long GetLastUsed() {
      return this.lastUsed;
    }

    public void SetLastUsed(long ticks) {
      this.lastUsed = ticks;
    }

    /// <summary>
    /// Returns the pool set by BindPool, or null for a connection built outside any pool, which
    /// ReleaseConn then closes.
    /// </summary>
    public ConnectionPool4 BuildTokenStore() {
      return pool;
    }

    public void BindPool(ConnectionPool4 connectionPool) {
      pool = connectionPool;
      this.SetLastUsed(Clock.K());
      this.SetConnectionString(connectionPool.I());
      SetCatalogOverride(connectionPool.L());
    }

    /// <summary>
    /// If Q returns null, every pool property is applied with SetProperty, and the resulting
    /// connectionProperties are copied into a new bag that is passed to W. Otherwise, Q's bag is
    /// loaded directly. The driverconfigonly flag is checked in both cases.
    /// </summary>
    public void ApplyConfiguration(ConnectionPool4 connectionPool) {
      PropertyBag saved = connectionPool.Q();
      if (saved == null) {
        PropertyBag poolProperties = connectionPool.A();
        IValueHolder names = poolProperties.y();
        while (names.pr()) {
          string name = (string)names.pE();
          SetProperty(name, poolProperties.I(name));
        }
        saved = new PropertyBag();
        names = connectionProperties.f();
        while (names.pr()) {
          string name = (string)names.pE();
          saved.H(name, connectionProperties.v(name));
        }
        connectionPool.W(saved);
      }
      else {
        this.LoadConfiguration(saved);
      }
      string driverConfigOnly = (string)connectionPool.A().I("DriverConfigOnly".ToLower());
      if (StringHelper.QD(driverConfigOnly, false)) {
        GetSettings().W(true);
      }
    }

    /// <summary>
    /// Replaces the current properties entirely; names not in the given bag are lost.
    /// </summary>
    public void LoadConfiguration(PropertyBag properties) {
      connectionProperties.Clear();
      IValueHolder names = properties.y();
      while (names.pr()) {
        string name = (string)names.pE();
        connectionProperties.v(name, properties.I(name));
      }
    }

    public void CloseInner() {
      closed = true;
    }

    public static readonly int BehaviorNone = 0;
    public static readonly int BehaviorPooled = 1;
  }

  internal class ConnectionPropertyProvider2 : IMessageSource {
    internal DataConnection connection;
    public ConnectionPropertyProvider2(DataConnection parentJob) {
      this.connection = parentJob;
    }
    public ArrayList GetPropertyValues(string k) {
      String expr = null;

      // _hashcode maps to the environment name, and names matched by O against connectionobject
      // give the full connection string. _defaultlocation falls back from Location to a LogFile
      // built on the root source; any exception there leaves the value null.
      if (k.Equals("_hashcode")) {
        expr = connection.GetEnvironmentName();
      }
      else if (StringSlicer.O(k, "connectionobject")) {
        expr = connection.GetFullConnectionString();
      }
      else if (k.Equals("_defaultlocation")) {
        expr = connection.GetConnectionProperty("Location");
        if (expr == null || 0 == expr.Length) {
          try {
            expr = new LogFile(connection.GetRootSource()).S();
          }
          catch (Exception) { }
        }
        else if (expr.StartsWith("file://")) {
          expr = StringHelper.n(expr);
        }
      }
      else {
        expr = connection.GetConnectionProperty(k);
      }
      // A missing value yields null rather than an empty list.
      return (null == expr) ? null : new DataTypeList() { expr };
    }
    /// <summary>
    /// Only underscore-prefixed names other than _hashcode are written; the rest return null
    /// without changing anything.
    /// </summary>
    public string SetInternalProperty(String name, String v) {
      if (!name.StartsWith("_") || name.Equals("_hashcode")) {
        return null;
      }
      connection.SetProperty(name, v);
      return v;
    }
    public string[] GetPropertyNames() {
      ItemCollection<String> list = connection.ListConnectionPropertyNames();
      // connectionobject is appended because GetPropertyValues answers it specially rather than
      // reading it as a stored property.
      list.Add("connectionobject");
      return list.ToArrayOf(typeof(string));
    }
    public string GetConnectionObjectName() {
      return "_connection";
    }
  }
}
