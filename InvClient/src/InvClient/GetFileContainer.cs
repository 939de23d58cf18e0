/*
 * Holds one whole file in memory, either read from a folder or given as bytes, and serves it as
 * numbered fragments of _blocksize bytes for upload. The constructor loads the data once and
 * computes its SHA-1 hash as Base64 and the fragment count. GetFileContainerFragment then copies
 * the file's name, hash and counts into a new FileContainer for each requested index. Callers loop
 * the index from 0 to blocksInt - 1, and each fragment raises MessageUsage with a progress text.
 */
using ServerEntities;
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;

namespace InvClient
{
    public class GetFileContainer
    {
        public readonly string _filename;
        public readonly string _folderPath;

        /// <summary>
        /// Set only by the byte-array constructor; when it is null, InitMerkerFileDL reads the file
        /// from _folderPath instead.
        /// </summary>
        public readonly byte[] _fileAsByteArray;



        #region Progress
        public event EventHandler<GFCEventArgs> MessageUsage;

        protected virtual void OnMessageSender(string nachricht)
        {
            GFCEventArgs rm = new GFCEventArgs(nachricht);
            if (MessageUsage != null)
                MessageUsage(this, rm);
        }

        #endregion

        /// <summary>
        /// Keeps the full data and hash; every fragment is cut from its DataContainer.
        /// </summary>
        public ServerEntities.FileContainer _merkerFileDL { get; set; }

        private int lengthArr;
        private double blocks;

        public GetFileContainer(string filename, string folderPath) 
        {
            _filename = filename;
            _folderPath = folderPath;
            InitMerkerFileDL();
        }
        public GetFileContainer(string filename, byte[] fileAsByteArray) 
        {
            _filename = filename;
            _fileAsByteArray = fileAsByteArray;
            InitMerkerFileDL();
        }

        public const int _blocksize = 30000;
        private int lastblockSize;
        public int blocksInt;
        /// <summary>
        /// liefert ein Fragment der Datei für die Übertragung
        /// </summary>
        /// <param name="counter">Fragment Zähler</param>
        /// <returns>Datanfragment</returns>
        public FileContainer GetFileContainerFragment(int counter)
        {
            FileContainer fileContainer = new FileContainer();
            fileContainer.Filename = _merkerFileDL.Filename;
            fileContainer.Identification = _merkerFileDL.Identification;
            fileContainer.Hash = _merkerFileDL.Hash;
            fileContainer.LastBlockSize = _merkerFileDL.LastBlockSize;
            fileContainer.PaketCounterMax = _merkerFileDL.PaketCounterMax;

            // The index blocksInt - 1 is the final fragment, taken with the remainder size; the
            // others take a full block. For a 65000-byte file, fragments 0 and 1 hold bytes
            // 0–29999 and 30000–59999, and fragment 2 starts at 60000 and takes 5000.
            if (counter == blocksInt - 1)
            {
                byte[] partBlock = _merkerFileDL.DataContainer.Skip(counter * _blocksize).Take(lastblockSize).ToArray();
                fileContainer.DataContainer = partBlock;
                OnMessageSender("Paket:" + _filename + " - " + counter.ToString() + "  Vorgang beendet");
            }
            else
            {
                byte[] partBlock = _merkerFileDL.DataContainer.Skip(counter * _blocksize).Take(_blocksize).ToArray();
                fileContainer.DataContainer = partBlock;
                OnMessageSender("Paket:" + _filename + " - " + counter.ToString() + " downloaded...");
            }
            // These values are written again from this object's own counts, so they win over the
            // copies taken from _merkerFileDL above.
            fileContainer.LastBlockSize = lastblockSize;
            fileContainer.PaketCounter = counter;
            fileContainer.PaketCounterMax = blocksInt;
            fileContainer.Hash = _merkerFileDL.Hash;
            if (fileContainer.DataContainer == null)
            {
                OnMessageSender("Paket:" + _filename + " - " + counter.ToString() + " handle failure...");
            }
            return fileContainer;
        }

        private void InitMerkerFileDL()
        {
            if (_merkerFileDL == null)
            {
                _merkerFileDL = new ServerEntities.FileContainer();
                _merkerFileDL.Filename = _filename;

                if(_fileAsByteArray == null)
                {
                    _merkerFileDL.DataContainer = File.ReadAllBytes(Path.Combine(_folderPath, _filename));
                }
                else
                {
                    _merkerFileDL.DataContainer = _fileAsByteArray;
                }

                using (SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider())
                {
                    _merkerFileDL.Hash = Convert.ToBase64String(sha1.ComputeHash(_merkerFileDL.DataContainer));
                }
                lengthArr = this._merkerFileDL.DataContainer.Length;
                // lengthArr / _blocksize is integer division done before the conversion to double,
                // so blocks is a whole number: 65000 gives 2, remainder 5000, and blocksInt 3.
                blocks = lengthArr / _blocksize;
                lastblockSize = lengthArr % _blocksize;
                blocksInt = (int)blocks + 1;
            };
        }
    }



}
