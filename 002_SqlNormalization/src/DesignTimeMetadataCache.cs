/*
 * Guards a file-backed metadata cache at a fixed path: each GetDataAccess call first runs
 * RefreshCache, which deletes the file once it has gone more than 30 minutes since its last access
 * and then stamps its access time with now, so the age is counted from the last use.
 */
using System;
using System.IO;
using EvdeFen.Sql;

namespace SqlNormalization {
  public class DesignTimeMetadataCache {
    private string _pathToV2;
    private IRealDbDataAccess _dataAccess;

    public DesignTimeMetadataCache(string v2) {
      _pathToV2 = v2;
    }

    public void RefreshCache(IRealDbDataAccess dataAccess, string path) {
      FileInfo fi = new FileInfo(path);
      // The data access is disconnected before the delete and reconnected after it, so the
      // connection is not open while the file is removed; a failed delete is rethrown as a driver
      // error without reconnecting.
      if (fi.Exists && DateTime.Now.Subtract(fi.LastAccessTime).TotalMinutes > 30) {
        if (dataAccess != null) {
          dataAccess.Disconnect();
        }
        try {
          fi.Delete();
        } catch (Exception ex) {
          throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The metadata used for additional design-time integration could not be loaded.", new object[] { ex.Message });
        }
        if (dataAccess != null) {
          dataAccess.Connect();
        }
      }
      fi = new FileInfo(path);
      if (fi.Exists) {
        fi.LastAccessTime = DateTime.Now;
      }
    }

    public void SetDataAccess(IRealDbDataAccess dataAccess) {
      _dataAccess = dataAccess;
    }

    public IRealDbDataAccess GetDataAccess() {
      RefreshCache(_dataAccess, _pathToV2);
      return _dataAccess;
    }
  }
}
