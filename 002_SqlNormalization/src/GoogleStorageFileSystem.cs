/*
 * File-system operations over buckets and object paths. Each operation splits its remote path with
 * PathParser.G into a bucket and an object path, selects the bucket on the base through P, and
 * then calls one base operation with the path. Folder operations append "/" to the path first.
 * Renaming always throws error 601.
 */
using System;
using System.Security;
using System.Security.Cryptography;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class GoogleStorageFileSystem : GoogleStorageClient {
		public GoogleStorageFileSystem(object owner, object settings, wiC session) : base(owner, settings) {
			this.session = session;
		}
		/// <summary>
		/// Existence is probed with HZ. Any AuthMechanismException counts as absent, while other
		/// exception types still propagate.
		/// </summary>
		private bool ObjectExists(string path) {
			bool exists;
			try {
				this.HZ(path);
				exists = true;
			} catch(AuthMechanismException) {
				exists = false;
			}
			return exists;
		}
		/// <summary>
		/// An empty bucket part is rejected with error 604 before any base call.
		/// </summary>
		private void SelectBucket(ItemList bucket) {
			bool empty = bucket.d() == 0;
			if (empty) {
				throw new AuthMechanismException(604, "RemotePath must be specified.");
			}
			base.P(bucket.u());
		}
		public void DeleteObject(string remotePath) {
			ItemList bucket = new ItemList();
			ItemList path = new ItemList(); 
			PathParser.G(remotePath, bucket, path, true );
			this.SelectBucket(bucket); 
			this.Hu(path.u()); 
		}
		public void DeleteFolder(string remotePath) {
			ItemList bucket = new ItemList();
			ItemList path = new ItemList(); 
			PathParser.G(remotePath, bucket, path, true );
			this.SelectBucket(bucket); 
			this.HX(path.u());
		}
		public void ListDirectory(string remotePath, bool recursive) {
			ItemList bucket = new ItemList();
			ItemList path = new ItemList(); 
			PathParser.G(remotePath, bucket, path, true );
			// With no bucket the call goes to Cf() instead of selecting a bucket, and the
			// recursive flag and path are ignored.
			bool flag = bucket.d() == 0;
			if (flag) {
				this.Cf();
			} else {
				base.P(bucket.u()); 
				flag = !recursive;
				if (flag) {
					// A non-recursive listing sets "/" as delimiter, so only the top level is
					// listed.
					this.He( "/" );
				}
				flag = path.d() > 0; 
				if (flag) {
					// Unless KE("/") is true, "/" is added to the path through K; the path is then
					// set with HC and HD(true).
					flag = path.KE( "/" ); 
					if (!flag) {
						path.K( "/" ); 
					}
					this.HC( path.u() ); 
					this.HD( true ); 
				}
				try {
					// Ce() runs at least once and repeats while c(fA()) is above 0, so a listing
					// returned in several parts is read to the end.
					do {
						this.Ce(); 
						flag = ((EmptyBytes)this).c( this.fA() ) > 0; 
					} while (flag); 
				} finally {
					this.He( "" ); 
					this.HC( "" ); 
					this.HH( "" ); 
					this.HD( false ); 
				} 
			}
		}
		public void MakeDirectory(string remotePath) {
			ItemList bucket = new ItemList();
			ItemList path = new ItemList(); 
			PathParser.G(remotePath, bucket, path, true );
			this.SelectBucket(bucket); 
			// An empty object path goes to fS() rather than HN.
			bool empty = path.d() == 0;
			if (empty) {
				this.fS();
			} else {
				empty = path.KE( "/" ); 
				if (!empty) {
					path.K( "/" ); 
				}
				this.HN( path.u() ); 
			}
		}
		public void RemoveDirectory(string remotePath) {
			ItemList bucket = new ItemList();
			ItemList path = new ItemList(); 
			PathParser.G(remotePath, bucket, path, true );
			this.SelectBucket(bucket); 
			// With no object path, Ce() fills the ready queue, each entry's J() value is passed to
			// Hu, and fz() runs last. Count is read again on each pass.
			bool empty = path.d() == 0;
			if (empty) {
				this.Ce(); 
				int i = 0;
				while (i < this.GetReadyQueue().Count) {
					this.Hu( ( ( ResponseArgs )this.GetReadyQueue()[i] ).J() );
					i++;
				} 
				this.fz(); 
			} else {
				empty = path.KE( "/" ); 
				if (!empty) {
					path.K( "/" ); 
				}
				this.Hu( path.u() ); 
			}
		}
		public void RenameFile(string source, string target) {
			throw new AuthMechanismException(601, "RenameFile is not supported for GoogleStorage.");
		}
		public void CreateNewFile(string remotePath, bool overwrite) {
			ItemList bucket = new ItemList();
			ItemList path = new ItemList(); 
			PathParser.G(remotePath, bucket, path, true );
			this.SelectBucket(bucket); 
			// The existence check runs only when overwrite is false. With overwrite set, HN is
			// called whether or not the object exists.
			bool allowed = overwrite || !this.ObjectExists(path.u());
			if (!allowed) {
				throw new AuthMechanismException(608, "Item with the same name already exists.");
			}
			this.HN( path.u() ); 
		}
		public void MoveFile(string source, string target) {
			ItemList sourceBucket = new ItemList();
			ItemList sourcePath = new ItemList();
			ItemList targetBucket = new ItemList();
			ItemList targetPath = new ItemList(); 
			PathParser.G(source, sourceBucket, sourcePath, true );
			PathParser.G(target, targetBucket, targetPath, true );
			// The target bucket is selected only so it gets the empty check. The source bucket is
			// selected last, so it is the one active when m runs with the target bucket and path
			// as arguments.
			this.SelectBucket(targetBucket); 
			this.SelectBucket(sourceBucket); 
			this.m( sourcePath.u(), targetBucket.u(), targetPath.u() ); 
		}

		private wiC session;
	}
}
