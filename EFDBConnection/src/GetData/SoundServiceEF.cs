/*
 * Plays feedback sounds when the options enable them. It uses WAV files from the Sounds folder
 * under the application base directory and falls back to the system beep when a file is missing.
 * SetOptionen must be called first; until then every play method returns silently.
 */
using InterfacesService;
using InventoryBibliothek;
using log4net;
using System;
using System.IO;
using System.Media;
using System.Reflection;

namespace EFDBConnection.GetData
{
    public class SoundServiceEF : ISoundService
    {
        #region private Variables
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private string _folderSounds = @"Sounds\";
        private OptionenObj _option;
        private DateTime lastPlayedSound;

        #endregion

        public SoundServiceEF()
        {
            // Replaces the relative path with one under the application base directory, so the
            // working directory does not matter.
            _folderSounds = AppDomain.CurrentDomain.BaseDirectory + @"Sounds\";
        }

        public void SetOptionen(OptionenObj opt)
        {
            _option = opt;
        }

        public void CheckSoundFilesExsits()
        {

        }

        public void PlayErrorSound()
        {
            if (_option == null) return;
            if (_option.optPlaySounds)
            {
                if (File.Exists(_folderSounds + @"ER1.wav"))
                {
                    var player = new SoundPlayer(_folderSounds + @"ER1.wav");
                    player.Play();
                }
                else
                {
                    SystemSounds.Beep.Play();
                }
            }
        }

        public void PlayHappySound()
        {
            if (_option == null) return;
            if (_option.optPlaySounds)
            {
                // Throttles bursts. lastPlayedSound is updated on every call, even a suppressed
                // one. Calls at 0, 1.5 and 3 seconds therefore play only the first, because each
                // gap is under 2 seconds. The first call plays because the field starts at
                // DateTime.MinValue.
                if (DateTime.Now > lastPlayedSound.AddSeconds(2))
                {
                    if (File.Exists(_folderSounds + @"OK1.wav"))
                    {
                        var player = new SoundPlayer(_folderSounds + @"OK1.wav");
                        player.Play();
                    }
                    else
                    {
                        SystemSounds.Beep.Play();
                    }
                }

                lastPlayedSound = DateTime.Now;
            }
        }

        public void PlaySuccessSound()
        {
            if (_option == null) return;
            if (_option.optPlaySounds)
            {
                SystemSounds.Beep.Play();
            }
        }
    }
}
