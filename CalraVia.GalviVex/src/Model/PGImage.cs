/*
 * PGImage records an image's id, relative path and file name. PGImagesContainer registers these
 * records by id in a Hashtable and loads the images on demand through BTUtil.SafeLoadImage. Every
 * load is tagged with the caller id given at construction, and Dispose passes that same caller id
 * to BTUtil.SafeDisposeImages. GetImageList builds a WinForms ImageList keyed by image id and
 * resolves paths under the container's base path. GetImageFromId resolves them under
 * Application.StartupPath instead.
 */
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Drawing;

using CalraVia.Core.Utils;

namespace CalraVia.GalviVex.Model
{
    class PGImage
    {
        internal string Id { get; set; }
        internal string Path { get; set; }
        internal string Name { get; set; }
        internal PGImage()
        {
            Id = string.Empty;
            Path = string.Empty;
            Name = string.Empty;
        }
        internal PGImage(string id, string path, string name)
        {
            Id = id;
            Path = path;
            Name = name;
        }
    }

    class PGImagesContainer
    {
        private string _callerId;

        // nome del file di configurazione dell'immagini
        string _basePath;

        // hastable contenente le informazioni associate 
        // alle immagini.
        // le chiavi sono gli id delle immagini
        Hashtable hImgTable = new Hashtable();

        internal PGImagesContainer(string callerId, string basePath)
        {
            _basePath = basePath;
            hImgTable = new Hashtable();
            _callerId = callerId;
        }

        internal void Dispose()
        {
            BTUtil.SafeDisposeImages(_callerId);
        }

        internal bool AddImage(string id, string path, string name)
        {
            // The first registration of an id wins; a duplicate returns false and the stored
            // record stays.
            if (hImgTable.ContainsKey(id))
            {
                return false;
            }
            else
            {
                PGImage img = new PGImage(id, path, name);
                hImgTable.Add(id, img);
                return true;
            }
        }

        private PGImage GetImage(string id)
        {
            if (!hImgTable.ContainsKey(id))
            {
                return null;
            }

            return (PGImage)hImgTable[id];
        }

        /// <summary>
        /// Unknown ids are skipped. Example: base "img", Path "icons" and Name "a.png" load
        /// "img\icons\a.png", added under its id.
        /// </summary>
        internal ImageList GetImageList(List<string> idList)
        {
            ImageList retList = new ImageList();

            foreach (string id in idList)
            {
                PGImage pgimg = GetImage(id);

                if (pgimg != null)
                {
                    Image timg = BTUtil.SafeLoadImage(_callerId, Path.Combine(_basePath, Path.Combine(pgimg.Path, pgimg.Name)));
                    retList.Images.Add(id, timg);
                }
            }

            return retList;
        }

        internal Image GetImageFromId(string id)
        {
            PGImage img = GetImage(id);
            // The id must be registered; for an unknown id GetImage returns null, and img.Path
            // throws NullReferenceException.
            return BTUtil.SafeLoadImage(_callerId, Path.Combine(Application.StartupPath, Path.Combine(img.Path, img.Name)));
        }

    }
}
