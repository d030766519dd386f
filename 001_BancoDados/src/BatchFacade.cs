/*
 * Loads SQL batch scripts embedded in the executing assembly and exposes them as three ordered
 * groups: the main batches, the ad hoc ones to run before a sync and the ad hoc ones to run after
 * it. The constructor does all the loading. It reads numbered script names from the assembly's
 * "InstallationSettings" resource and maps each name to a manifest resource under
 * ".DeltaScripts.". It opens each resource that exists as a ResourceSet and turns its "BatchCount"
 * and "Batch1".."BatchN" entries into strings, either decompressed or UTF-8 decoded. The get_sql
 * methods then flatten these BatchFile objects, and only the main resource sets are kept for
 * ResourceSets and get_batch_count.
 */
namespace BancoDados
{
	using System.Resources;
	using System.Collections.Generic;
	using System.Reflection;
    using System.IO;
    using System;
    using BancoDados.Library.TraceManager;

    public class BatchFacade
    {
        /// <summary>
        /// Key prefixes in the settings resource, so the before-sync names are read from
        /// "BeforeSyncAdhoc1", "BeforeSyncAdhoc2" and so on.
        /// </summary>
        private const string BEFORESYNC_ADHOC 	= "BeforeSyncAdhoc";
        private const string AFTERSYNC_ADHOC 	= "AfterSyncAdhoc";

        /// <summary>
        /// Holds only the main script sets; the before-sync and after-sync sets are not kept after
        /// construction.
        /// </summary>
        public System.Collections.IEnumerable ResourceSets
        {
            get{return resourcesets;}
        }

        /// <summary>
        /// The iscompressed flag applies to all three groups alike. Names that have no matching
        /// manifest resource are dropped without error, so file numbers count only the sets that
        /// were found.
        /// </summary>
        public BatchFacade(bool iscompressed)
        {
            IList<string> 	Batchresources   			= get_batch_resource_names_from_installer_resource           ();
            IList<string> 	Adhocresources_beforesync   = get_adhoc_batch_resource_names_from_installer_resource    (BEFORESYNC_ADHOC);
            IList<string> 	Adhocresources_aftersync    = get_adhoc_batch_resource_names_from_installer_resource    (AFTERSYNC_ADHOC);
    		
            resourcesets  = get_batch_resources_from_assembly_manifest (Batchresources);
            _sqlbatches   = create_decompressed_batch_from_assembly_resource_sets        (resourcesets, iscompressed);

            IList<System.Resources.ResourceSet>			bssqlsets			        = get_batch_resources_from_assembly_manifest (Adhocresources_beforesync);
            IList<System.Resources.ResourceSet> 		assqlsets			        = get_batch_resources_from_assembly_manifest (Adhocresources_aftersync );
 
            _beforesyncsqlbatches   = create_decompressed_batch_from_assembly_resource_sets        (bssqlsets, iscompressed);
            _aftersyncsqlbatches    = create_decompressed_batch_from_assembly_resource_sets        (assqlsets, iscompressed);
        }

        public IEnumerable<string> get_sql()
        {
            return get_sql_from(_sqlbatches      )	;
        }

        public IEnumerable<string> get_before_sync_sql()
        {
            return get_sql_from(_beforesyncsqlbatches);
        }

        public IEnumerable<string>  get_after_sync_sql ()
        {
            return get_sql_from(_aftersyncsqlbatches)	;
        }

        /// <summary>
        /// This is a lazy iterator that yields every non-blank batch of the first file, then of the
        /// next file, in list order.
        /// </summary>
        private IEnumerable<string> get_sql_from(IList<IBatchFile<string>> batches)
        {
        	foreach(IBatchFile<string> s in batches)
            	foreach(string sql in s.batch)
                	yield return sql;
		}

        /// <summary>
        /// Reads "file1", "file2" and so on, and stops at the first key that is missing or empty.
        /// If "file3" is absent, a "file4" entry is never read.
        /// </summary>
        private IList<string> get_batch_resource_names_from_installer_resource()
        {
            int i = 0;
            IList<string> batchresources = new List<string>();

            while(true)
            {
                i++;
                string key = "file"+i;
                string fn = get_instance_property(key);

                if(string.IsNullOrEmpty(fn))
                    break;

                // Each name is turned into a manifest resource name such as "<assembly
                // name>.DeltaScripts.<value>".
                batchresources.Add(Assembly.GetExecutingAssembly().GetName().Name + ".DeltaScripts." + fn);
            }
            return batchresources;
        }

        /// <summary>
        /// Uses the same numbered-key scheme as the main list, with batchtype as the prefix in
        /// place of "file".
        /// </summary>
        private IList<string> get_adhoc_batch_resource_names_from_installer_resource(string batchtype)
        {
            int i = 0;
            IList<string> Adhocbatchresources = new List<string>();

            while (true)
            {
                i++;
                string key = batchtype + i;
                string fn = get_instance_property(key);

                if (string.IsNullOrEmpty(fn))
                    break;

                Adhocbatchresources.Add(Assembly.GetExecutingAssembly().GetName().Name + ".DeltaScripts." + fn);
            }
            return Adhocbatchresources;
        }

        private static IList<ResourceSet> get_batch_resources_from_assembly_manifest(IList<string> resourcenames)
        {
            Assembly executingAssembly          = Assembly.GetExecutingAssembly();
            IList<ResourceSet> reseourceSets    = new List<ResourceSet>();

            foreach (string str in resourcenames)
            {
                // Returns null when the assembly has no resource by that name, and the check below
                // skips such names.
                Stream manifestResourceStream = executingAssembly.GetManifestResourceStream(str);

                if (manifestResourceStream != null)
                {
                    ResourceSet rs = new ResourceSet(manifestResourceStream);
                    reseourceSets.Add(rs);
                }
            }
            return reseourceSets;
        }

        /// <summary>
        /// Always decompresses, and numbers the files from 1 in list order.
        /// </summary>
        private IList<IBatchFile<string>> create_decompressed_batch_from_assembly_resource_files(IList<string> resourcefiles)
        {
            IList<IBatchFile<string>> 	batch_file 		= new List<IBatchFile<string>>();
            int 						filenumber 		= 0;
            foreach (string str in resourcefiles)
            {
                // needn't check empty strings 
                filenumber++;

                IBatchFile<string> bf = get_string_batch_file_from_compressed_resource_file(str, filenumber);
                batch_file.Add(bf);
            }
            return batch_file;
        }

        private IList<IBatchFile<string>> create_decompressed_batch_from_assembly_resource_sets(IList<ResourceSet> resourcesets, bool iscompressed)
        {
            IList<IBatchFile<string>>   batch_file 	            = new List<IBatchFile<string>>();
            int 					    filenumber 	            = 0;
            foreach (ResourceSet set in resourcesets)
            {
                filenumber++;

                IBatchFile<string> bf = get_string_batch_file_from_compressed_resource_sets(set, filenumber, iscompressed);
                batch_file.Add(bf);
            }
            return batch_file;
        }

        /// <summary>
        /// Builds one numbered BatchFile from a set's "BatchCount" and "Batch&lt;i&gt;" entries,
        /// where i runs from 1 to the count. The size is the sum of the UTF-8 bytes of each
        /// decompressed string, or of each raw entry when the data is not compressed. Any failure
        /// is traced with the 1-based index of the batch being read, then rethrown unchanged.
        /// </summary>
        internal IBatchFile<string> get_string_batch_file_from_compressed_resource_sets(ResourceSet resourceset, int filenumber, bool iscompressed)
        {
            int             bsize    	=   0;
            IList<string>   sc          =   new List<string>();
            // A missing "BatchCount" gives null, and Convert.ToInt32 turns null into 0, so the
            // loop does not run and the file is returned empty.
            int 			batchcount  =	Convert.ToInt32(resourceset.GetObject("BatchCount"));
            int 			counter 	= 	0;

            try
            {
                for (int i = 1; i <= batchcount; i++)
                {
                    counter++;
                    byte[] 		byarr 	= (byte[])resourceset.GetObject("Batch" + i);
                    string 		s 		= string.Empty;
                    if (iscompressed)
                    {
                        Decompresser 	dec 	 = new Decompresser(byarr);
                                        s 		 = dec.DecompressedString;
                                        bsize 	+= StringToByteArray(s).Length;
                    }
                    else
                    {
                        s = ByteToString(byarr);
                        bsize += byarr.Length;
                    }

                    // Whitespace-only batches are left out of the list, but both branches have
                    // already added their bytes to bsize.
                    if (s.Trim().Length > 0)
                        sc.Add(s)       ;
                }
            }catch (Exception e)
            {
                SmartTrace.TraceInfo("Error in Get String for Batch file @ counter "+counter);
                SmartTrace.TraceError(e );
                throw;
            }

            return new BatchFile<string>(filenumber, bsize, sc);
        }

        /// <summary>
        /// Differs from the resource-set version: it opens the ResourceSet by file name and counts
        /// bytes only for batches that are kept. For example, with three batches where the second
        /// is blank, the size covers batches one and three only.
        /// </summary>
        private IBatchFile<string> get_string_batch_file_from_compressed_resource_file(string ResourceFile, int filenumber)
        {
            int             bsize	=   0       ;
            IList<string>   sc      =   new List<string>();

            var resourceset = new ResourceSet(ResourceFile);
            int batchcount  = Convert.ToInt32(resourceset.GetObject("BatchCount"));

            for (int i = 1; i <= batchcount; i++)
            {
                byte[]      byarr   =   (byte[])resourceset.GetObject("Batch" + i);
                Decompresser dec	= new Decompresser(byarr);
                string       s 		= dec.DecompressedString;

                if (s.Trim().Length > 0)
                {
                    bsize += StringToByteArray(s).Length;
                    sc.Add(s);
                }
            }

            return new BatchFile<string>(filenumber, bsize, sc);
        }

        /// <summary>
        /// Uses UTF-8, so a non-ASCII character counts as two to four bytes in the reported size.
        /// </summary>
        private static byte[] StringToByteArray(string str)
        {
            var encoding = new System.Text.UTF8Encoding();
            return encoding.GetBytes(str);
        }

        private static string ByteToString(byte[] bytes)
        {
            var encoding = new System.Text.UTF8Encoding();
            return encoding.GetString(bytes);
        }



        /// <summary>
        /// Creates the ResourceManager for "&lt;assembly name&gt;.InstallationSettings" on the
        /// first call and reuses it afterwards. Any exception is swallowed, and a missing value
        /// becomes an empty string, which ends the name-reading loops above.
        /// </summary>
        private string get_instance_property(string name)
        {
            string value = null;
            try
            {
                if (_InstanceResourceProperties == null)
                {
                    Assembly	executingAssembly	= System.Reflection.Assembly.GetExecutingAssembly();
                    string 		executingname 	= executingAssembly.GetName().Name;
                    string 		resourcefilename= executingname + ".InstallationSettings";

                    _InstanceResourceProperties = new ResourceManager(resourcefilename, executingAssembly)   ;
                }

                value = _InstanceResourceProperties.GetString(name);
            }
            catch
            {}

            if (value == null)
            {
                value = string.Empty;
            }

            return value;
        }

        /// <summary>
        /// Sums "BatchCount" over the main sets only, so the total includes blank batches that
        /// get_sql leaves out and excludes all ad hoc batches.
        /// </summary>
        public long get_batch_count()
        {
            long bc = 0;

            foreach(ResourceSet set in resourcesets)
            {
                bc 	+= Convert.ToInt32(set.GetObject("BatchCount"));
            }

            return bc;
        }

        /// <summary>
        /// Null until the first call to get_instance_property, and cached after that.
        /// </summary>
        ResourceManager _InstanceResourceProperties		= 	null;

        IList<IBatchFile<string>> _sqlbatches 			= 	new List<IBatchFile<string>>();
        IList<IBatchFile<string>> _beforesyncsqlbatches = 	new List<IBatchFile<string>>();
        IList<IBatchFile<string>> _aftersyncsqlbatches 	= 	new List<IBatchFile<string>>();
        IList<ResourceSet> resourcesets            	=   new List<ResourceSet>()       ;
    }

    /// <summary>
    /// Immutable from outside the class; it keeps the list reference it was given, not a copy.
    /// </summary>
    public class BatchFile<T> : IBatchFile<T>
    {
        private int     _fileNumber;
        private long    _size        ;
        private IList<T> _batch       ;

        public BatchFile(int fileNumber, long size, IList<T> batch)
        {
            this.fileNumber = fileNumber;
            this.size = size;
            this.batch = batch;
        }

        public int fileNumber { get { return _fileNumber; } private set { _fileNumber = value; } }
        public long size      { get { return _size;        } private set { _size = value;         } }
        public IList<T> batch { get { return _batch;       } private set { _batch = value;        } }
    }

}
