/*
 * Maintains a set of server channels for one logical connection and moves between them on failure
 * or after a commit. It also resolves and evaluates function columns in SQL formulas. Initialize
 * turns connection properties into an ordered channel array: the primary server comes first,
 * followed by deduplicated alternates parsed by AlternateServerParser. OpenDefaultChannel then
 * opens channel 0. HandleFailure and SwitchOnCommit ask the configured SwitchStrategy for another
 * channel and report every change through NotifySwitch. The FunctionColumn family computes values
 * and lazily cached result types for generic functions and for ABS, AVG, CASE and CAST.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization { 
/// <summary>
/// Base for a clustered connection; subclasses supply session creation and switch notification.
/// Initialize must run before OpenDefaultChannel, which must run before HandleFailure,
/// SwitchOnCommit or SwitchChannel, because those read channels and currentChannel.
/// </summary>
internal abstract class ClusterConnection : IFlushable { 

    /// <summary>
    /// Source of the connection properties read by Initialize and of the logger used throughout.
    /// </summary>
    protected internal ConnectionBase connectionBase;
    /// <summary>
    /// Passed unchanged to NotifySwitch on every switch.
    /// </summary>
    protected internal IDataAccess dataAccess;

    /// <summary>
    /// Closed by OnChannelsUnavailable when the strategy finds no usable channel; nothing happens
    /// when it is null.
    /// </summary>
    private IResettable connection;

    /// <summary>
    /// Built by Initialize in address order, so index 0 is the primary server that
    /// OpenDefaultChannel opens.
    /// </summary>
    private RefreshScheduler[] channels;

    /// <summary>
    /// Channel whose session is active; replaced only through SwitchChannel or OpenDefaultChannel.
    /// </summary>
    private RefreshScheduler currentChannel;

    /// <summary>
    /// Holds "none", "failover" or "loadBalance" after Initialize; "none" makes HandleFailure
    /// rethrow, and "loadBalance" makes SwitchOnCommit rotate.
    /// </summary>
    private string switchMode;

    /// <summary>
    /// Chooses the next channel and keeps the last failure, so it can rethrow that failure when no
    /// channel remains.
    /// </summary>
    private SwitchStrategy switchStrategy;

    /// <summary>
    /// Becomes true only when the Replication property matches "true".
    /// </summary>
    private bool replication;

    /// <summary>
    /// Parsed from MasterSize, and falls back to 1 when parsing throws.
    /// </summary>
    private int masterSize;

    /// <summary>
    /// Called once per distinct server address during Initialize; each result is wrapped in its own
    /// RefreshScheduler.
    /// </summary>
    protected internal abstract ICounter CreateSession(string host, int port);

    /// <summary>
    /// Receives a null previousSession when the default channel is first opened, and otherwise the
    /// session of the channel being left.
    /// </summary>
    protected internal abstract void NotifySwitch(IDataAccess access, ICounter previousSession, ICounter currentSession);

    /// <summary>
    /// Reacts to an unavailability event by checking whether any channel can still be used, and
    /// closes the connection only if none can.
    /// </summary>
    public void OnChannelsUnavailable() { 
        Log(3, "[Cluster] ", "Received an fireUnavailable event");

        bool w1 = connection != null; if(w1) { 
            try { 
                // The return value is ignored; the call matters only because CountAvailable throws
                // when the count is zero, which leads to the close below.
                switchStrategy.CountAvailable(channels);
            } catch (System.Exception ex) { 
                Log(3, "[Cluster] ", "There is no available channels, error: " + StringHelper.GetMessage(ex));

                try { 
                    // A failure to close is logged and swallowed, so the event handler itself
                    // never throws from here.
                    connection.CloseInner();
                } catch (System.Exception error) { 
                    Log(3, "[Cluster] ", "Failed to disconnect the DataConnection, error: " + StringHelper.GetMessage(error));

                }
            }
        }
    }

    
    /// <summary>
    /// Reads switching, replication, size and address properties, validates host and port, and
    /// builds one channel per unique address. Missing or unrecognised mode and strategy values fall
    /// back to failover and sequential.
    /// </summary>
    public void Initialize() { 
        string switchModeStr = connectionBase.GetConnectionProperty("SwitchMode");

        // Each option is tested in turn; any other value, including an absent one, leaves the
        // default "failover".
        bool w2 = !StringHelper.IsKeyMatch(switchModeStr, "none"); if(!w2) { 
            switchMode = "none";
        } else { w2 = !StringHelper.IsKeyMatch(switchModeStr, "failover"); if(!w2) { 
                switchMode = "failover";
            } else { w2 = !StringHelper.IsKeyMatch(switchModeStr, "loadBalance"); if(!w2) { 
                    switchMode = "loadBalance";
                } else { 
                    switchMode = "failover";
                }
            }
        }

        string switchStrategyStr = connectionBase.GetConnectionProperty("SwitchStrategy");

        // Any strategy name other than sequence, random or bestResponse gets the sequential
        // strategy.
        w2 = !StringHelper.IsKeyMatch(switchStrategyStr, "sequence"); if(!w2) { 
            switchStrategy = new SequentialSwitchStrategy();
        } else { w2 = !StringHelper.IsKeyMatch(switchStrategyStr, "random"); if(!w2) { 
                switchStrategy = new RandomSwitchStrategy();
            } else { w2 = !StringHelper.IsKeyMatch(switchStrategyStr, "bestResponse"); if(!w2) { 
                    switchStrategy = new BestResponseSwitchStrategy();
                } else { 
                    switchStrategy = new SequentialSwitchStrategy();
                }
            }
        }

        string replicationStr = connectionBase.GetConnectionProperty("Replication");

        w2 = !StringHelper.IsKeyMatch(replicationStr, "true"); if(!w2) { 
            replication = true;
        } else { w2 = !StringHelper.IsKeyMatch(replicationStr, "false"); if(!w2) { 
                replication = false;
            } else { 
                replication = false;
            }
        }

        string masterSizeStr = connectionBase.GetConnectionProperty("MasterSize");

        try { 
            // The exception is caught so that a malformed MasterSize never aborts initialization.
            this.masterSize = StringHelper.ParseInt(masterSizeStr, 1);
        } catch (System.Exception e) { 
            masterSize = 1;
        }

        string server = null;
        string hostStr = connectionBase.GetConnectionProperty("host");

        w2 = StringHelper.IsNullOrEmpty(hostStr); if(!w2) { 
            server = hostStr;
        }

        // When both are set, server wins over host because it is assigned second.
        string serverStr = connectionBase.GetConnectionProperty("server");

        w2 = StringHelper.IsNullOrEmpty(serverStr); if(!w2) { 
            server = serverStr;
        }

        w2 = !StringHelper.IsNullOrEmpty(server); if(!w2) { 
            throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLUSTER, "The server/host setting cannot be null");
        }

        string portStr = connectionBase.GetConnectionProperty("port");

        w2 = !StringHelper.IsNullOrEmpty(portStr); if(!w2) { 
            throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLUSTER, "The port setting cannot be null");
        }

        // A non-numeric port yields -1 through the default and is rejected by the negative check
        // below, just like an explicit negative value.
        int port = StringHelper.ParseInt(portStr, -1);

        w2 = port < 0; if(w2) { 
            throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLUSTER, "The port setting '{0}' is invalid.", portStr);
        }

        ItemCollection<ServerAddress> uris = new ItemCollection<ServerAddress>();

        // The primary address is added first so that it ends up as channel 0.
        uris.Add(new ServerAddress(server, port));

        string alternateServers = connectionBase.GetConnectionProperty("AlternateServers");

        w2 = StringHelper.IsNullOrEmpty(alternateServers); if(!w2) { 
            // Alternates without an explicit port inherit the primary port.
            AlternateServerParser server_parser = new AlternateServerParser(alternateServers, port);

            server_parser.Parse();

            ServerAddress[] servers = server_parser.GetServers();

            for (int i = 0; i < servers.Length; i ++) { 
                ServerAddress ss = servers[i];

                bool contain = false;

                // Checks against every address collected so far, primary and earlier alternates
                // alike. Given host:5432 plus alternates "host,other,other:5432", only other:5432
                // is added.
                for (int j = 0; j < uris.GetCount(); j ++) { 
                    ServerAddress master = uris.ItemAt(j);

                    w2 = StringHelper.IsKeyMatch(ss.host, master.host) && ss.port == master.port;

                    if(w2) { 
                        contain = true;

                        break;
                    }
                }

                w2 = !contain;

                if(w2) { 
                    uris.Add(ss);
                }
            }
        }

        RefreshScheduler[] newChannels = new RefreshScheduler[uris.GetCount()];

        // Channels keep the order of uris, which is the order the sequential strategy rotates
        // through.
        for (int x = 0; x < uris.GetCount(); x ++) { 
            newChannels[x] = new RefreshScheduler(this.CreateSession(uris.ItemAt(x).host, uris.ItemAt(x).port));
        }

        this.channels = newChannels;
    }

    /// <summary>
    /// Handles an execution error either by rethrowing it (mode none) or by advancing the failed
    /// channel's schedule and switching to the channel the strategy selects next.
    /// </summary>
    public void HandleFailure(System.Exception error, string failedMethod) { 
        // Recorded before anything else, so that if the strategy then finds no channel it rethrows
        // this error instead of a generic "No more channels." error.
        switchStrategy.RecordException(error);

        RefreshScheduler sourceChannel = this.currentChannel;

        bool w3 = StringHelper.IsKeyMatch(this.switchMode, "none"); if(w3) { 
            throw error;
        }

        try { 
            // Errors here are only logged, so that a channel which cannot be advanced does not
            // block the switch.
            sourceChannel.AdvanceSchedule();
        } catch (System.Exception e) { 
            connectionBase.GetLogger().Log(3, LogModule.Core, StringHelper.FormatString("Failed to close current channel, error message: {0}", StringHelper.GetMessage(e)));

        }

        connectionBase.GetLogger().Log(1, LogModule.Core, StringHelper.FormatString("Failed to execute method {0}, trying to do failover switch, error message: {1}", failedMethod, StringHelper.GetMessage(error)));

        // SelectNextChannel may throw the recorded error when no channel is available, and that
        // error then propagates to the caller.
        SwitchChannel(SelectNextChannel(this.currentChannel));
    }

    /// <summary>
    /// Called after a successful commit; only load-balance mode moves to another channel, and the
    /// other modes leave the current one in place.
    /// </summary>
    public void SwitchOnCommit() { 
        bool w4 = !StringHelper.IsKeyMatch(switchMode, "loadBalance"); if(!w4) { 
            connectionBase.GetLogger().Log(1, LogModule.Core, "Commit successfully, trying to do load balancing switch");

            SwitchChannel(this.SelectNextChannel(currentChannel));
        }
    }

    /// <summary>
    /// Asks the strategy for a channel and tries Pause on it when it reports IsStarted. If Pause
    /// fails, the channel's schedule is advanced and selection recurses from that channel, until a
    /// Pause succeeds, a channel not reporting IsStarted is picked, or the strategy throws.
    /// </summary>
    private RefreshScheduler SelectNextChannel(RefreshScheduler channel) { 
        RefreshScheduler selectedChannel = switchStrategy.SelectChannel(channels, channel);

        bool w5 = !selectedChannel.IsStarted(); if(!w5) { 
            try { 
                selectedChannel.Pause();
            } catch (System.Exception e) { 
                connectionBase.GetLogger().Log(3, LogModule.Core, "Failed to open the selected transport channel, try to select another");

                try { 
                    selectedChannel.AdvanceSchedule();
                } catch (System.Exception error) { 
                    connectionBase.GetLogger().Log(3, LogModule.Core, StringHelper.FormatString("Failed to close the selected channel, error message: {0}", StringHelper.GetMessage(error)));

                }

                // Passing the failed channel as the current one makes the sequential strategy move
                // past it.
                selectedChannel = this.SelectNextChannel(selectedChannel);
            }
        }

        return selectedChannel;
    }

    public RefreshScheduler GetCurrentChannel() { 
        return currentChannel;
    }

    /// <summary>
    /// Opens channel 0 and reports it with no previous session. A failure whose cause chain holds a
    /// retryable or provider error is routed through HandleFailure; any other failure is rethrown.
    /// </summary>
    public void OpenDefaultChannel() { 
        currentChannel = channels[0];

        try { 
            currentChannel.Pause();

            // Runs only after Pause succeeds, so subscribers are never told about a channel whose
            // Pause threw.
            NotifySwitch(dataAccess, null, currentChannel.GetSession());
        } catch (System.Exception underlyingException) { 
            Log(3, "[Cluster] ", "Failed to open the default transport channel");

            // The catch block sees the wrapped exception; the cause chain is searched for the
            // first exception that failover can act on.
            System.Exception t = this.GetRootException(underlyingException);

            bool w6 = t != null; if(w6) { 
                HandleFailure(t, "initDefaultChannel");
            } else { 
                throw;
            }
        }

        // Marks whichever channel is current at this point, which after a successful failover is
        // the replacement rather than channel 0.
        currentChannel.MarkFinished();
    }

    public void SwitchChannel(RefreshScheduler newChannel) { 
        // The old session is captured before currentChannel is overwritten, so NotifySwitch
        // receives both sessions.
        ICounter o = currentChannel.GetSession();

        this.currentChannel = newChannel;

        NotifySwitch(dataAccess, o, newChannel.GetSession());
    }

    /// <summary>
    /// Walks the InnerException chain from the outermost exception and returns the first link that
    /// has retry behaviour or is a ProviderException. It returns null when no link qualifies or
    /// when the input is null.
    /// </summary>
    public System.Exception GetRootException(System.Exception exception) { 
        System.Exception result = null;

        System.Exception cause = exception;

        while (cause != null) { 
            bool w7 = !FailoverErrors.HasRetryBehavior2(cause) && !(cause is ProviderException); if(!w7) { 
                result = cause;

                break;
            }

            cause = cause.InnerException;
        }

        return result;
    }

    /// <summary>
    /// Calls Start on every channel that reports IsPaused; a failure is logged and the loop carries
    /// on with the remaining channels.
    /// </summary>
    public void CloseAllChannels() { 
        RefreshScheduler[] allChannels = channels;

        for (int i = 0; i < allChannels.Length; i ++) { 
            RefreshScheduler channel = allChannels[i];

            bool w8 = !channel.IsPaused(); if(!w8) { 
                try { 
                    channel.Start();
                } catch (System.Exception underlyingException) { 
                    Log(3, "[Cluster] ", "Failed to close this transport channel");

                }
            }
        }
    }

    /// <summary>
    /// Skips logging when the connection has no logger, so the callers need no null checks of their
    /// own.
    /// </summary>
    private void Log(int level, string moduleId, string logMessage) { 
        bool w9 = connectionBase.GetLogger() != null; if(w9) { 
            connectionBase.GetLogger().Log(level, LogModule.Core, moduleId + logMessage);

        }
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// Shared base for channel selection; subclasses choose from the array, and this base supplies the
/// availability count and the remembered last exception.
/// </summary>
internal abstract class SwitchStrategy { 

    /// <summary>
    /// Set by RecordException and rethrown by CountAvailable when no channel is available.
    /// </summary>
    protected internal System.Exception lastException;

    public abstract RefreshScheduler SelectChannel(RefreshScheduler[] channels, RefreshScheduler currentChannel);

    public void RecordException(System.Exception exception) { 
        lastException = exception;
    }

    /// <summary>
    /// Returns the channels that report IsPaused or IsStarted, in array order. CountAvailable runs
    /// first, so an empty result is impossible: it throws instead.
    /// </summary>
    protected internal ItemCollection<RefreshScheduler> GetAvailableChannels(RefreshScheduler[] channels) { 
        int num = CountAvailable(channels);

        ItemCollection<RefreshScheduler> connectedChannels = new ItemCollection<RefreshScheduler>(num);

        for (int i = 0; i < channels.Length; i ++) { 
            // Uses the same predicate as CountAvailable, so the list length matches num unless
            // channel state changes in between.
            bool w10 = !channels[i].IsPaused() && !channels[i].IsStarted(); if(!w10) { 
                connectedChannels.Add(channels[i]);

            }
        }

        return connectedChannels;
    }

    /// <summary>
    /// Counts the channels that report IsPaused or IsStarted. Before testing a channel, it resets
    /// that channel if it is refreshing and its next run time has already passed. A zero count
    /// throws.
    /// </summary>
    protected internal int CountAvailable(RefreshScheduler[] channels) { 
        int num = 0;

        bool w11;
        for (int i = 0; i < channels.Length; i ++) { 
            // The reset comes before the availability test, so a channel whose refresh delay has
            // expired can be counted in the same pass.
            w11 = channels[i].IsRefreshing() && RefreshScheduler.GetCurrentSeconds() > channels[i].GetNextRunTime(); if(w11) { 
                channels[i].Reset();
            }

            w11 = !channels[i].IsPaused() && !channels[i].IsStarted(); if(!w11) { 
                num ++;

            }
        }

        // With no channels left, the last recorded failure is preferred over the generic error, so
        // callers see the original cause.
        w11 = num == 0; if(w11) { 
            w11 = lastException != null; if(w11) { 
                throw lastException;
            }

            throw FailoverErrors.CreateUnsupportedException(new ErrorRecord(ErrorSource.CLUSTER, 0, "No more channels."), null);
        }

        return num;
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// Rotates through channels in array order, starting after the current one and wrapping around to
/// the start.
/// </summary>
internal sealed class SequentialSwitchStrategy : SwitchStrategy { 

    public override RefreshScheduler SelectChannel(RefreshScheduler[] channels, RefreshScheduler currentChannel) { 
        CountAvailable(channels);

        // Stays -1 when currentChannel is null or not in the array, so the search below begins at
        // index 0. The comparison is by reference, and the last match wins.
        int j = -1;

        bool w12;
        for (int i = 0; i < channels.Length; i ++) { 
            w12 = channels[i] == (object) currentChannel; if(w12) { 
                j = i;
            }
        }

        RefreshScheduler selectedInux;

        // Steps forward until a channel reports IsPaused or IsStarted. With channels A, B, C,
        // current B and only B available, it checks C, then A, then B, and returns B.
        // CountAvailable has already thrown if none is available, which keeps the loop from
        // spinning forever.
        do { 
            j = (j + 1) % channels.Length;

            selectedInux = channels[j];

            w12 = !selectedInux.IsPaused() && !selectedInux.IsStarted();
        } while (w12);

        return selectedInux;
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// Picks uniformly among the available channels, ignoring the current one; the same channel can be
/// picked again.
/// </summary>
internal sealed class RandomSwitchStrategy : SwitchStrategy { 

    /// <summary>
    /// A single static generator is shared by every instance of this strategy.
    /// </summary>
    private static System.Random random = new System.Random();

    public override RefreshScheduler SelectChannel(RefreshScheduler[] channels, RefreshScheduler currentChannel) { 
        ItemCollection<RefreshScheduler> connectedChannels = this.GetAvailableChannels(channels);

        // Next returns a value from 0 to count minus 1, and count is at least 1 because
        // GetAvailableChannels throws otherwise.
        int index = random.Next(connectedChannels.GetCount());

        return connectedChannels.ItemAt(index);
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// Picks the available channel with the smallest non-negative last check time, then refreshes that
/// time from the chosen channel's GetSessionId.
/// </summary>
internal sealed class BestResponseSwitchStrategy : SwitchStrategy { 

    public override RefreshScheduler SelectChannel(RefreshScheduler[] channels, RefreshScheduler currentChannel) { 
        CountAvailable(channels);

        long fastestTime = long.MaxValue;

        // Stays 0 when no available channel has a non-negative time, so channel 0 is used in that
        // case.
        int fastestChannelIndex = 0;

        bool w13;
        for (int i = 0; i < channels.Length; i ++) { 
            w13 = !channels[i].IsPaused() && !channels[i].IsStarted(); if(!w13) { 
                long time = channels[i].GetLastCheckTime();

                // The strict less-than keeps the earlier index on ties: with times 40, 25, 25 the
                // second channel wins.
                w13 = time >= 0 && time < fastestTime; if(w13) { 
                    fastestTime = time;

                    fastestChannelIndex = i;
                }
            }
        }

        RefreshScheduler fastestChannel = channels[fastestChannelIndex];

        long serverTime = fastestChannel.GetSessionId();

        // A negative value from GetSessionId rejects the channel: its schedule is advanced, with
        // errors ignored, and selection restarts.
        w13 = serverTime >= 0; if(!w13) { 
            try { 
                fastestChannel.AdvanceSchedule();
            } catch (System.Exception e) {}

            // Restarts with a null current channel, because this strategy never uses the current
            // one.
            fastestChannel = this.SelectChannel(channels, null);
        } else { 
            fastestChannel.SetLastCheckTime(serverTime);
        }

        return fastestChannel;
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// Host and port pair used for both the primary server and the alternates; it is immutable after
/// construction.
/// </summary>
internal sealed class ServerAddress { 

    public readonly string host;
    public readonly int port;

    public ServerAddress(string host, int port) { 
        this.host = host;
        this.port = port;
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// Parses a comma-separated alternate server list into addresses, where entries without an explicit
/// port use defaultPort.
/// </summary>
internal sealed class AlternateServerParser { 

     private ServerAddress[] addresses;

    private readonly string serverList;

    private readonly int defaultPort;

    public AlternateServerParser(string srvStr, int port) { 
        serverList = srvStr;
        defaultPort = port;
    }

     /// <summary>
     /// Each entry goes through a small state machine: 0 is the start, 1 is inside brackets, 2 is a
     /// plain host and 3 is the port. Bracketed hosts and hosts holding several colons keep their
     /// colons. Any non-digit other than a colon after the host separator throws.
     /// </summary>
     public void Parse() { 
        string[] servers = StringHelper.SplitList(serverList, ",");

        addresses = new ServerAddress[servers.Length];

        for (int i = 0; i < servers.Length; i ++) { 
            string srvStr = servers[i];

            // The state is reset for each entry, and so are both builders, so entries never share
            // characters.
            int state = 0;

            SqlTextBuilder host = new SqlTextBuilder();

            SqlTextBuilder port = new SqlTextBuilder();

            bool w14;
            for (int j = 0; j < srvStr.Length; j ++) { 
                char ch = srvStr[j];

                switch (state) { 
                    case 0:
                        // An opening bracket is dropped, and its content is collected verbatim
                        // until the closing bracket; "[::1]:5000" gives host ::1 and port 5000.
                        w14 = ch == '['; if(!w14) { 
                            state = 2;

                            host.Append(ch);
                        } else { 
                            state = 1;

                        }

                        break;

                    case 1:
                        // Only the closing bracket ends the host, so colons inside brackets are
                        // kept as host text.
                        w14 = ch == ']'; if(!w14) { 
                            host.Append(ch);
                        } else { 
                            state = 3;

                        }

                        break;

                    case 2:
                        // A colon starts the port only when it is the last colon in the entry and
                        // the host gathered so far has none. "db1:5000" splits into db1 and 5000,
                        // while "fe80::1" stays entirely host.
                        w14 = ch == ':'; if(w14) { 
                            bool lastColon = true;

                            for (int ip = j + 1; ip < srvStr.Length; ip ++) { 
                                char tempc = srvStr[ip];

                                w14 = tempc == ':'; if(w14) { 
                                    lastColon = false;

                                    break;
                                }
                            }

                            string tempStr = host.ToString();

                            bool hostHasColon = tempStr.IndexOf(':') != -1;

                            w14 = !lastColon || hostHasColon; if(!w14) { 
                                state = 3;
                            } else { 
                                host.Append(ch);

                            }
                        } else { 
                            host.Append(ch);
                        }

                        break;

                    case 3:
                        // Extra colons in the port section are skipped, so "[h]::80" still gives
                        // port 80; anything else that is not a digit makes the entry invalid.
                        w14 = ch == ':'; if(!w14) { 
                            w14 = char.IsDigit(ch); if(!w14) { 
                                throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLUSTER, "The server setting '{0}' is invalid.", srvStr);
                            } else { 
                                port.Append(ch);
                            }
                        }

                        break;
                }
            }

            // When no port digits were collected, the address falls back to defaultPort.
            w14 = port.P() > 0; if(!w14) { 
                addresses[i] = new ServerAddress(host.ToString(), defaultPort);
            } else { 
                // The collected string is digits only, but a value beyond the int range makes
                // int.Parse throw an OverflowException.
                addresses[i] = new ServerAddress(host.ToString(), int.Parse(port.ToString()));
            }
        }

    }

    internal ServerAddress[] GetServers() { 
        return addresses;
    }
}
}


namespace SqlNormalization { 
internal class ClusterErrorBehavior : ErrorBehavior { 

    public ClusterErrorBehavior() { }

}
}


namespace SqlNormalization { 
/// <summary>
/// Exception whose ToString shows the source in brackets when it is set: "[x] Cluster error: msg"
/// rather than "Cluster error: msg".
/// </summary>
internal class ClusterException : System.Exception { 

    private string source;

    public override string ToString() { 
        bool w15 = !StringHelper.IsNullOrEmpty(source); if(!w15) { 
            return "Cluster error: " + Message;
        } else { 
            return "[" + source + "] Cluster error: " + Message;
        }
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// Formula column that resolves a function once per instance, evaluates its argument expressions
/// per row, and passes their values to the function. Server-side functions are instead read
/// directly from the result set.
/// </summary>
internal class FunctionColumn : ColumnFormulaBase { 

    /// <summary>
    /// One buffer, sized once from the argument count, is reused on every ComputeValue call;
    /// between calls it holds the previous row's values.
    /// </summary>
    protected internal readonly object[] arguments;

    protected internal readonly SqlFormulaColumn sourceColumn;

    private readonly string functionName;

    private readonly ItemCollection<ColumnMapping> argumentExpressions;

    /// <summary>
    /// Resolved lazily by GetFunction and kept for the life of the column, so the first context
    /// decides which function is used.
    /// </summary>
    private IFunction function;

    /// <summary>
    /// Cached after the first GetResultType call, and never recomputed afterwards.
    /// </summary>
    private ResultDataType resultType;

    /// <summary>
    /// Created on first use from the first context's connection, then reused for every evaluation.
    /// </summary>
    private FunctionEvaluationContext evaluationContext;

    public FunctionColumn(SqlFormulaColumn column, string functionName, ItemCollection<ColumnMapping> arguments) { 
        sourceColumn = column;

        this.functionName = functionName;

        argumentExpressions = arguments;

        function = null;

        this.arguments = new object[argumentExpressions == null ? 0 : argumentExpressions.GetCount()];

        evaluationContext = null;
    }

    /// <summary>
    /// Server-side functions take the already computed value from the result set column matching
    /// sourceColumn. Other functions evaluate each argument into the shared buffer and call
    /// Evaluate with the cached evaluation context.
    /// </summary>
    public override object ComputeValue(FormulaEvaluationContext context, IResultSet rs) { 
        IFunction function = GetFunction(context);

        bool w16 = function.IsServerSideFunction(); if(w16) { 
            ColumnInfo md = context.GetMetadata(sourceColumn);

            w16 = md == null; if(w16) { 
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unable to find the '{0}' column in the ResultSet.", sourceColumn.GetAlias());
            }

            return rs.GetValue(md.GetOrdinal());
        }

        int[] dataTypes = null;

        w16 = function is ScalarFunctionBase; if(w16) { 
            dataTypes = ((ScalarFunctionBase) function).GetArgumentTypes();
        }

        for (int i = 0; i < arguments.Length; i ++) { 
            ColumnMapping expressionTree = argumentExpressions.ItemAt(i);

            object value = expressionTree == null ? null : expressionTree.ComputeValue(context, rs);

            // The conversion applies only when the function declares a type for this position, the
            // context accepts date-time strings, and the argument is a column whose type is 16. It
            // then fires only for string values whose declared type is 6, the code CAST assigns to
            // datetime names.
            w16 = dataTypes != null && i < dataTypes.Length; if(w16) { 
                w16 = context.GetAcceptSourceDateTimeString(); if(w16) { 
                    w16 = (expressionTree is ColumnExpression) && expressionTree.GetResultType(context).DataType == 16; if(w16) { 
                        int dataType = dataTypes[i];

                        w16 = dataType == 6 && value is string; if(w16) { 
                            value = context.GetConverter().GetValueAsRSBDateTime(value);
                        }
                    }
                }
            }

            arguments[i] = value;
        }

        FunctionEvaluationContext fc = CreateEvaluationContext(context);

        // The result type is set just for this call and cleared in the finally block, so the
        // reused context never keeps a stale type when Evaluate throws.
        fc.SetFunctionResultDataType(GetResultType(context));

        try { 
            return function.Evaluate(fc, arguments);
        } finally { 
            fc.SetFunctionResultDataType(null);
        }
    }

    /// <summary>
    /// Asks the function for its return type. When the answer is -99, the type comes from
    /// result-set metadata for server-side functions, or else from the first aggregate argument
    /// whose type is not -99. Otherwise sizes come from ColumnFactory.v.
    /// </summary>
    public override ResultDataType GetResultType(FormulaEvaluationContext context) { 
        bool w17 = resultType == null; if(w17) { 
            IDataConnection conn = context.GetConnection();

            IFunction fc = GetFunction(context);

            // Receives the shared argument buffer, which is all null until ComputeValue has filled
            // it.
            int dataType = fc.GetReturnDataType(arguments);

            w17 = -99 == dataType; if(w17) { 
                w17 = fc.IsServerSideFunction(); if(w17) { 
                    ColumnInfo md = context.GetMetadata(sourceColumn);

                    w17 = md != null; if(w17) { 
                        resultType = new ResultDataType(md.GetDataType(), md.GetColumnSize(), md.GetPrecision(), md.GetScale());
                    }
                }

                w17 = resultType == null; if(w17) { 
                    w17 = fc.IsAggregateFunction() && argumentExpressions != null; if(w17) { 
                        for (int i = 0; i < argumentExpressions.GetCount(); i ++) { 
                            ResultDataType childDataType = argumentExpressions.ItemAt(i).GetResultType(context);

                            w17 = -99 != childDataType.DataType; if(w17) { 
                                resultType = childDataType;

                                break;
                            }
                        }

                    }
                }

            }

            // Also reached when the -99 fallbacks found nothing, in which case the sizes are
            // requested for the type code -99 itself.
            w17 = resultType == null; if(w17) { 
                int[] sizes = ColumnFactory.v(conn, dataType, null, null, null);

                resultType = new ResultDataType(dataType, sizes[0], sizes[1], sizes[2]);
            }

        }

        return resultType;
    }

    /// <summary>
    /// Resolves the function from the context on first use and throws when the context knows no
    /// function for sourceColumn.
    /// </summary>
    public override IFunction GetFunction(FormulaEvaluationContext context) { 
        bool w18 = function == null; if(w18) { 
            function = context.GetFunction(sourceColumn);

            w18 = function == null; if(w18) { 
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "The function '{0}' is not supported.", functionName);
            }
        }

        return function;
    }

    /// <summary>
    /// A resolved function that cannot be pre-evaluated makes the column unspecified. Otherwise
    /// every argument must be non-null and specified; the function check is skipped while it is
    /// still unresolved.
    /// </summary>
    public override bool IsSpecified() { 
        bool w19 = function != null && !function.IsPreEvaluatable(); if(w19) { 
            return false;
        }

        bool r = true;

        ItemEnumerator<ColumnMapping> childEnumerator = argumentExpressions.GetItemEnumerator();

    try { 
        while (childEnumerator.MoveNext()) { 
            ColumnMapping mz = childEnumerator.get_Current();

            w19 = mz != null && mz.IsSpecified(); if(!w19) { 
                r = false;

                break;
            }
        }

     } finally { 
        // The enumerator is disposed in a finally block so that the early break still releases it.
        w19 = childEnumerator != null; if(w19) ((IDisposable) childEnumerator).Dispose();
    }

        return r;
    }

    protected internal int ArgumentCount() { 
        bool w20 = argumentExpressions != null; if(w20) { 
            return argumentExpressions.GetCount();
        } else { 
            return 0;
        }

    }

    protected internal ColumnMapping GetArgument(int i) { 
        return argumentExpressions.ItemAt(i);
    }

    /// <summary>
    /// The cast requires the first context's connection to be a ConnectionBase; later contexts
    /// reuse the cached instance.
    /// </summary>
    protected internal FunctionEvaluationContext CreateEvaluationContext(FormulaEvaluationContext context) { 
        bool w21 = evaluationContext == null; if(w21) { 
            evaluationContext = new ProviderEvaluationContext((ConnectionBase) context.GetConnection());
        }

        return evaluationContext;
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// ABS takes the type and scale of its first argument and converts the computed value to that type.
/// </summary>
internal sealed class AbsFunctionColumn : FunctionColumn { 

    private ResultDataType resultType;

    public AbsFunctionColumn(SqlFormulaColumn column, ItemCollection<ColumnMapping> arguments) : base(column, "ABS", arguments) {}

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet rs) { 
        // Virtual dispatch makes the base call use this class's GetResultType as the function
        // result type.
        object value = base.ComputeValue(context, rs);

        bool w22 = value == null; if(w22) { 
            return null;
        }

        ResultDataType rdt = GetResultType(context);

        return context.GetConverter().GetValueAsObject(value, rdt.DataType, rdt.Scale);
    }

    /// <summary>
    /// Without arguments there is no type to borrow, and the expression is rejected as invalid.
    /// </summary>
    public override ResultDataType GetResultType(FormulaEvaluationContext context) { 
        bool w23 = resultType == null; if(w23) { 
            int i = ArgumentCount();

            w23 = i > 0; if(w23) { 
                resultType = GetArgument(0).GetResultType(context);
            }

            w23 = resultType == null; if(w23) { 
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Invalid {0} expression.", "ABS");
            }

        }

        return resultType;
    }
}
}


namespace SqlNormalization { 
/// <summary>
/// AVG keeps the base result type for codes 17, 7, 5 and 6, the codes CAST assigns to time,
/// decimal, date and datetime. Every other code becomes 8, the code CAST assigns to double and
/// float, with sizes from ColumnFactory.v.
/// </summary>
internal sealed class AvgFunctionColumn : FunctionColumn { 

    private ResultDataType resultType;

    public AvgFunctionColumn(SqlFormulaColumn column, ItemCollection<ColumnMapping> arguments) : base(column, "AVG", arguments) {}

    public override ResultDataType GetResultType(FormulaEvaluationContext context) { 
        bool w24 = resultType == null; if(w24) { 
            ResultDataType argumentDataType = base.GetResultType(context);

            int dataType = -1;

            switch (argumentDataType.DataType) { 
                case 17:
                case 7:
                case 5:
                case 6:

                    break;

                default:
                    dataType = 8;

                    break;
            }

            w24 = dataType == -1; if(w24) { 
                resultType = argumentDataType;
            } else { 
                int[] sizes = ColumnFactory.v(context.GetConnection(), dataType, null, null, null);

                resultType = new ResultDataType(dataType, sizes[0], sizes[1], sizes[2]);
            }
        }

        return resultType;
    }
}
}


namespace SqlNormalization { 
internal sealed class CaseFunctionColumn : FunctionColumn { 

    private readonly ColumnMapping inputExpression;

    private readonly ColumnMapping elseExpression;

    private readonly ItemCollection<ConditionalValueExpression> whenList;

    private ResultDataType resultType;

    /// <summary>
    /// Passes null arguments to the base, so the inherited argument buffer is empty and CASE reads
    /// its own input, WHEN and ELSE expressions.
    /// </summary>
    public CaseFunctionColumn(SqlFormulaColumn column, ColumnMapping inputExpression, ItemCollection<ConditionalValueExpression> whenList, ColumnMapping elseExpression) : base(column, "CASE", null) { 
        this.inputExpression = inputExpression;

        this.whenList = whenList;

        this.elseExpression = elseExpression;
    }

    /// <summary>
    /// Uses the same server-side shortcut as the base; otherwise it evaluates the CASE and converts
    /// a non-null result to the unified result type.
    /// </summary>
    public override object ComputeValue(FormulaEvaluationContext context, IResultSet rs) { 
        IFunction function = GetFunction(context);

        bool w25 = function.IsServerSideFunction(); if(w25) { 
            ColumnInfo md = context.GetMetadata(sourceColumn);

            w25 = md == null; if(w25) { 
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unable to find the '{0}' column in the ResultSet.", sourceColumn.GetAlias());
            }

            return rs.GetValue(md.GetOrdinal());
        }

        object value = EvaluateCase(context, rs);

        w25 = value == null; if(w25) { 
            return null;
        }

        ResultDataType rdt = GetResultType(context);

        return context.GetConverter().GetValueAsObject(value, rdt.DataType, rdt.Scale);
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context) { 
        // Starts from the first WHEN branch type and replaces it whenever PrefersSecond favours
        // the new branch's type; the ELSE type gets the same test last. An empty WHEN list throws.
        bool w26 = resultType == null; if(w26) { 
            for (int i = 0; i < whenList.GetCount(); i ++) { 
                ResultDataType trdt = whenList.ItemAt(i).GetResultType(context);

                w26 = resultType != null && !ValueOrderChecker.PrefersSecond(resultType.DataType, trdt.DataType); if(!w26) { 
                    resultType = trdt;
                }
            }

            w26 = resultType == null; if(w26) { 
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unable to read the WHEN expression.");
            }

            w26 = elseExpression != null; if(w26) { 
                ResultDataType ertdt = elseExpression.GetResultType(context);

                w26 = ValueOrderChecker.PrefersSecond(resultType.DataType, ertdt.DataType); if(w26) { 
                    resultType = ertdt;
                }
            }
        }

        return resultType;
    }

    /// <summary>
    /// Needs the optional input and every WHEN branch to be specified, plus an ELSE that exists and
    /// is specified, so a CASE without ELSE is never specified.
    /// </summary>
    public override bool IsSpecified() { 
        bool w27 = inputExpression != null; if(w27) { 
            w27 = !inputExpression.IsSpecified(); if(w27) { 
                return false;
            }
        }

        for (int i = 0; i < whenList.GetCount(); i ++) { 
            ConditionalValueExpression when = whenList.ItemAt(i);

            w27 = !when.IsSpecified(); if(w27) { 
                return false;
            }
        }

        w27 = elseExpression != null && elseExpression.IsSpecified(); if(!w27) { 
            return false;
        } else { 
            return true;
        }

    }

    /// <summary>
    /// With an input expression, the branches are compared by equality in order; without one, each
    /// branch evaluates its own condition. The first match wins, then ELSE, then null.
    /// </summary>
    private object EvaluateCase(FormulaEvaluationContext context, IResultSet rs) { 
        bool hasInput = false;

        object input = null;

        bool w28 = inputExpression != null; if(w28) { 
            input = inputExpression.ComputeValue(context, rs);

            hasInput = true;
        }

        w28 = whenList != null; if(w28) { 
            for (int i = 0; i < whenList.GetCount(); i ++) { 
                ConditionalValueExpression when = whenList.ItemAt(i);

                w28 = hasInput; if(w28) { 
                    object whenValue = when.GetLeftOperand().ComputeValue(context, rs);

                    object match = context.GetComparer().Compare(input, whenValue, ComparisonType.EQUAL);

                    // A null comparison result, such as one involving null operands, counts as no
                    // match and moves on to the next branch.
                    w28 = match != null && (bool) match; if(w28) { 
                        return when.GetRightOperand().ComputeValue(context, rs);
                    }
                } else { 
                    object value = when.ComputeValue(context, rs);

                    // NoValue is a sentinel compared by reference; any other result, null
                    // included, ends the search with that value.
                    w28 = ConditionalValueExpression.NoValue != value; if(w28) { 
                        return value;
                    }
                }
            }

        }

        w28 = elseExpression != null; if(w28) { 
            return elseExpression.ComputeValue(context, rs);
        } else { 
            return null;
        }

    }
}
}


namespace SqlNormalization { 
/// <summary>
/// CAST derives its result type from constant arguments: index 1 is the target type name, index 2
/// an optional size and index 3 an optional scale. Index 0 is the value being converted.
/// </summary>
internal sealed class CastFunctionColumn : FunctionColumn { 

    private ResultDataType resultType;

    public CastFunctionColumn(SqlFormulaColumn column, ItemCollection<ColumnMapping> arguments) : base(column, "CAST", arguments) { }

    public override ResultDataType GetResultType(FormulaEvaluationContext context) { 
        bool w29 = resultType == null; if(w29) { 
            int i = ArgumentCount();

            object dummy = null;

            object scale = null;

            // Arguments are evaluated with a null result set, so only constant expressions can
            // supply size and scale here.
            w29 = i >= 4; if(w29) { 
                dummy = GetArgument(2).ComputeValue(context, null);

                scale = GetArgument(3).ComputeValue(context, null);
            } else { w29 = i >= 3; if(w29) { 
                    dummy = GetArgument(2).ComputeValue(context, null);
                }
            }

            w29 = i >= 2; if(w29) { 
                string targetDataType = (string) GetArgument(1).ComputeValue(context, null);

                int dataType;

                object length = null;

                object precision = null;

                object scale2 = null;

                // Text-like names take the optional size as a length, and integer names take it as
                // a precision. Real, floating and decimal names also take the scale argument.
                w29 = StringHelper.Qg(targetDataType, "varchar") || StringHelper.Qg(targetDataType, "string") || StringHelper.Qg(targetDataType, "nvarchar") || StringHelper.Qg(targetDataType, "nchar") || StringHelper.Qg(targetDataType, "char") || StringHelper.Qg(targetDataType, "text") || StringHelper.Qg(targetDataType, "ntext"); if(w29) { 
                    dataType = 16;

                    length = dummy;
                } else { w29 = StringHelper.Qg(targetDataType, "tinyint"); if(w29) { 
                        dataType = 14;

                        precision = dummy;
                    } else { w29 = StringHelper.Qg(targetDataType, "short") || StringHelper.Qg(targetDataType, "smallint") || StringHelper.Qg(targetDataType, "int16"); if(w29) { 
                            dataType = 10;

                            precision = dummy;
                        } else { w29 = StringHelper.Qg("int", targetDataType) || StringHelper.Qg("integer", targetDataType) || StringHelper.Qg("int32", targetDataType); if(w29) { 
                                dataType = 11;

                                precision = dummy;
                            } else { w29 = StringHelper.Qg(targetDataType, "long") || StringHelper.Qg(targetDataType, "bigint") || StringHelper.Qg(targetDataType, "int64"); if(w29) { 
                                    dataType = 12;

                                    precision = dummy;
                                } else { w29 = StringHelper.Qg(targetDataType, "real"); if(w29) { 
                                        dataType = 15;

                                        precision = dummy;

                                        scale2 = scale;
                                    } else { w29 = StringHelper.Qg(targetDataType, "double") || StringHelper.Qg(targetDataType, "float"); if(w29) { 
                                            dataType = 8;

                                            precision = dummy;

                                            scale2 = scale;
                                        } else { w29 = StringHelper.Qg(targetDataType, "decimal") || StringHelper.Qg(targetDataType, "numeric") || StringHelper.Qg(targetDataType, "number"); if(w29) { 
                                                dataType = 7;

                                                precision = dummy;

                                                scale2 = scale;

                                                // A precision given without a scale gets scale 0, so
                                                // a decimal with size 10 becomes precision 10 and
                                                // scale 0.
                                                w29 = precision != null && scale2 == null; if(w29) { 
                                                    scale2 = 0;
                                                }
                                            } else { w29 = StringHelper.Qg(targetDataType, "bool") || StringHelper.Qg(targetDataType, "boolean") || StringHelper.Qg(targetDataType, "bit"); if(w29) { 
                                                    dataType = 3;
                                                } else { w29 = StringHelper.StartsWithPrefix(StringHelper.fH(targetDataType), "datetime", true) || StringHelper.Qg(targetDataType, "timestamp"); if(w29) { 
                                                        dataType = 6;

                                                        scale2 = dummy;
                                                    } else { w29 = StringHelper.StartsWithPrefix(StringHelper.fH(targetDataType), "date", true); if(w29) { 
                                                            dataType = 5;

                                                            scale2 = dummy;
                                                        } else { w29 = StringHelper.Qg(targetDataType, "time"); if(w29) { 
                                                                dataType = 17;

                                                                scale2 = dummy;
                                                            } else { w29 = StringHelper.Qg(targetDataType, "guid") || StringHelper.Qg(targetDataType, "uuid"); if(w29) { 
                                                                    dataType = 9;

                                                                    length = dummy;
                                                                } else { w29 = StringHelper.Qg(targetDataType, "binary"); if(w29) { 
                                                                        dataType = 1;

                                                                        length = dummy;
                                                                    } else { w29 = StringHelper.Qg(targetDataType, "varbinary"); if(w29) { 
                                                                            dataType = 1;

                                                                            length = dummy;
                                                                        } else { w29 = StringHelper.Qg(targetDataType, "longvarbinary"); if(w29) { 
                                                                                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "{0} is not supported as a target type for CAST.", targetDataType);
                                                                            } else { 
                                                                                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unknown datatype: {0}.", targetDataType);
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                IDataConnection conn = context.GetConnection();

                // A DataConnection lets its metadata provider size the type from the raw objects.
                // Other connections get string forms, so a precision of 10 is passed to
                // ColumnFactory.v as "10".
                w29 = conn is DataConnection; if(w29) { 
                    DataConnection mdi = (DataConnection) conn;

                    var myParams = mdi.GetMetadataProvider();

                    ResultDataType dt = myParams.bN(dataType, length, precision, scale2);

                    resultType = new ResultDataType(dataType, dt.ColumnSize, dt.Precision, dt.Scale);
                } else { 
                    int[] sizes = ColumnFactory.v(conn, dataType, length == null ? null : "" + length, precision == null ? null : "" + precision, scale2 == null ? null : "" + scale2);

                    resultType = new ResultDataType(dataType, sizes[0], sizes[1], sizes[2]);
                }
            }

            // Fewer than two arguments leave resultType unset, so this exception is thrown.
            w29 = resultType == null; if(w29) { 
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Invalid CASE expression.");
            }

        }

        return resultType;
    }

    /// <summary>
    /// A constant string first argument that matches "inf" or "-inf" makes the CAST unspecified;
    /// every other case defers to the base argument check.
    /// </summary>
    public override bool IsSpecified() { 
        bool w29 = ArgumentCount() >= 2 && GetArgument(0) is ConstantStringColumn; if(w29) { 
            ConstantStringColumn ele = (ConstantStringColumn) GetArgument(0);

            string strValue = (string) ele.ComputeValue(null, null);

            w29 = !StringHelper.IsKeyMatch(strValue, "inf") && !StringHelper.IsKeyMatch(strValue, "-inf"); if(!w29) { 
                return false;
            }
        }

        return base.IsSpecified();
    }
}
}
