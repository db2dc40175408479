/*
 * Reads query results page by page while extra page requests run in parallel. ReadNext(sql) queues
 * one PageRequestJob per follow-up query. The first ReadPages call runs the base cursor and, if
 * jobs were queued, starts a ProviderQueue and a shared PageBuffer and submits every job.
 * ReadNext() then polls the buffer, waits while jobs still run, and stops once the completed count
 * U reaches the job count. Job failures are stored in v and rethrown by the next ReadNext();
 * Release stops the queue and drops the buffer.
 */
using System;
using System.Net.Sockets; 
using System.Threading; 

using EvdeFen.Sql;

namespace SqlNormalization {
	 internal partial class ParallelPageReader : PageProviderBase, IPageJobListener { 
		 public override bool ReadNext() {															
			object lockObject = null;
			if( cmn == null ) {
				return false; 
			}
			if( v != null ) {
				throw v;
			}
			bool allJobsDone = false; 
			if( config != null ) {
				var bufferedCount = c.oX(); 
				// Splits the buffered count by the page buffer size o: with 125 buffered and o =
				// 50, the message shows [125, 25/2].
				var pageOffset = bufferedCount % o;
				var pageNumber = bufferedCount / o;
				config.LogMessage( 2, LogModule.ExecPage, "[Read] prepare read page [{0}, {1}/{2}].)", new object[] { bufferedCount, pageOffset, pageNumber } ); 
			}
			var readStart = Clock.K(); 
			while( true ) {
				// When the buffer returns null and jobs are still running, the loop waits 20 on E
				// and polls again. E's lock is taken with Monitor.Enter before the wait and is
				// always released in the finally.
				cachedPages = c.P(readStart);
				if( cachedPages == null ) { 
					// U is compared with the job count; OnJobCompleted is what raises it.
					if( U == m.GetCount() ) {
						config.LogMessage( 2, LogModule.SqlTransaction, "All the query job completed. Jobs count [{0}]", new object[] { m.GetCount() } ); 
						allJobsDone = true; 
						break; 
					} 
					var lockTaken = false; 
					try {
						System.Threading.Monitor.Enter(lockObject = this.E, ref lockTaken);
					
						ThreadWaiter.c(this.E, 20 ); 
					} finally {
						if( lockTaken )
  							System.Threading.Monitor.Exit(lockObject);
					}
				} 

				if( cachedPages != null ) {
					// B adds up every page item handed out, and GetQueryText formats it through
					// StringHelper.nQ.
					B += cachedPages.GetCount(); 
					break;
				}
			} 

			if( cachedPages == null ) {
				// Once all jobs are done, the queue is shut down through cmn.v() before returning
				// false.
				if( allJobsDone ) {
					cmn.v(); 
				}
				return false; 
			} 
			
			return true; 
		} 

		public override string GetQueryText() {
			return StringHelper.nQ( B ); 
		} 

		protected internal override ItemCollection<IPropertyBag> ReadPages() {
			if( cmn == null ) {
				StartJobs(); 
			}
			return cachedPages;
		} 

		public override void ReadNext( string sql ) {
			try {
				var jobParameters = base.services.NV();
				StringHelper.UW( base.services.NN(), jobParameters, false );
				// The follow-up sql goes into the job parameters under "rows@next". Any error is
				// kept in v, so ReadNext() throws it later instead of it escaping here.
				jobParameters.ME( "rows@next", sql );
				var job = new PageRequestJob( sql, jobParameters );
				Enqueue( job ); 
			} catch( System.Exception e ) {
				v = e; 
			}
		} 

		public void Enqueue( PageRequestJob job ) {
			if( m == null ) {
				m = new ItemCollection<JobResultBase>(); 
			}
			m.Add( job ); 
		} 

		public override void Release() {
			if( cmn != null ) {
				cmn.v(); 
				cmn = null; 
			}
			if( c != null ) {
				c.qC(); 
				c = null; 
				config.LogMessage( 2, LogModule.SqlMessage, "Parallel page provider closed.", new object[0] ); 
			}
		} 

		private void StartJobs() {
			// startTicks is set once, on the first call only.
			if( startTicks == 0 ) {
				startTicks = Clock.K(); 
			}
			var cursor = ExecutionFactory.Dq( base.services, owner, parameters ); 
			PageProviderBase.ValidateKeys( config, cursor ); 
			cachedPages = cursor.ExecuteQuery();
			if( m != null ) {
				// PageBufferSize defaults to 50; ParallelLevel falls back to the database option,
				// which itself defaults to 2.
				o = StringHelper.ParseInt( config.GetConnectionProperty( "PageBufferSize" ),  50 ); 
				int parallelLevel = StringHelper.ParseInt( config.GetConnectionProperty( "ParallelLevel" ), config.GetDbOptionInt( EvdeFen.Sql.DbOptions.ParallelLevel, 2 ) );

				// Buffer mode 1 is chosen when the select has ORDER BY items, otherwise 2.
				int bufferMode = 2; 
				var stateStore = ( IHandlerRegistry )base.services.jo( "statestore" ); 
				var select = query.GetQuery().GetSelect(); 
				if( select != null && select.GetOrderBy().Size() > 0 ) {
					bufferMode = 1; 
				}
				cmn = new ProviderQueue( this, parallelLevel );
				c = new PageBuffer<IPropertyBag>( o, bufferMode, config );
				// The buffer is registered in the state store under "chunkbuffer" before any job
				// is submitted, and CreateJob hands each job that same state store.
				stateStore.qX( ChunkBufferKey, c ); 

				for( int i = 0; i < m.GetCount(); i++ ) {
					cmn.c( m.ItemAt( i ) ); 
				}
			}
		} 

		public void CreateJob( IJobScheduler scheduler ) {
			var options = new JobStartOptions(); 
			options.c = owner; 
			options.L = query; 
			options.cha = cmo;
			options.F = pageSize; 
			options.l = p; 
			options.b = AuthMode.OpenMode; 
			options.cgz = ExecutionFactory.A();  
			// A failure while building the request is stored in v, but the options are still
			// passed to the scheduler.
			try {
				var request = new StatementRequest( statement, options.L, options.cha, options.F, options.c, options.l, options.b, null );
				options.H = options.cgz.G( request, null );
				options.H.Xj( "statestore", base.services.jo( "statestore" ) ); 
				options.H.Xj( "pageprovider", this ); 
			} catch( CodedException e ) {
				v = e; 
			}
			scheduler.rE( options ); 
		} 

		public void OnJobQueued( IJobScheduler scheduler ) {

		} 

		public void OnJobCancelled( IJobScheduler scheduler ) {

		} 

		public void OnJobProcessed( IJobScheduler scheduler, JobResultBase job ) {
			if( job is PageRequestJob ) {
				( ( PageRequestJob )job ).L( config ); 
			}
		} 

		public void OnJobCompleted( IJobScheduler scheduler, JobResultBase job ) {
			config.LogMessage( 2, LogModule.SqlMessage, "Job [{0}] completed.", new object[] { job.E() } ); 
			// Incremented with Interlocked because ReadNext compares U with the job count.
			System.Threading.Interlocked.Increment( ref U ); 
		} 

		public void OnJobFailed( IJobScheduler scheduler, JobResultBase job, System.Exception e ) { 
			// Only the latest failure is kept, and ReadNext() throws it.
			v = e; 
		}

		public void LogMessage( string e ) {
			config.LogMessage( 5, LogModule.TpjeTrace, e, new object[0] ); 
		}

		private static readonly string ChunkBufferKey = "chunkbuffer";
	}
} 
