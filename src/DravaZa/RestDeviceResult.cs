/*
 * Holds the outcome of one REST call to a device: the result kind, the HTTP status, the request
 * path, an optional caller tag, and a body that is either parsed JSON or raw bytes with a file
 * name, plus a debug dump of that body.
 */
using Common;
using System;
using System.IO;
using System.Text;

namespace DravaZa
{
    public class RestDeviceResult
    {
        public enum TypeResult
        {
            Ok,
            Wait,
            Error
        }

        public enum TypeBody
        {
            Nothing,
            Json,
            File
        }


        /// <summary>
        /// -1 means no HTTP status was recorded, as for Error results and for methods that keep
        /// only OK replies.
        /// </summary>
        public int httpStatusCode = -1;
        /// <summary>
        /// Defaults to Error, so a result built with the parameterless constructor reports failure.
        /// </summary>
        public TypeResult result = TypeResult.Error;
        /// <summary>
        /// Tells whether bodyAsJsonItem or bodyAsBinary holds the body; Nothing when neither was
        /// filled.
        /// </summary>
        public TypeBody typeBody = TypeBody.Nothing;
        public JsonItem bodyAsJsonItem = null;
        public byte[] bodyAsBinary = null;
        public string fileName = null;
        public object tag = null;
        public string errorText = null;
        public string debugUrl = null;

        public RestDeviceResult()
        {
        }

        public RestDeviceResult(TypeResult parResult)
        {
            result = parResult;
        }

        public RestDeviceResult(TypeResult parResult, string parUrl)
        {
            result = parResult;
            debugUrl = parUrl;
        }

        public void DebugOut()
        {
            if (result == TypeResult.Ok)
            {
                switch (typeBody)
                {
                    case TypeBody.Json:
                        if (bodyAsJsonItem != null)
                        {
                            StringBuilder sbText = new StringBuilder();
                            bodyAsJsonItem.DebugOut(0, sbText);
                        }
                        break;

                    case TypeBody.File:
                        if (bodyAsBinary != null && bodyAsBinary.Length > 0)
                        {
                            // Try to save the body into a file
                            string fileFullName = "C:\\Temp\\Wampfile.demo";
                            if (!string.IsNullOrEmpty(fileName))
                                fileFullName = "C:\\Temp\\" + fileName;
                            try
                            {
                                // Writes only when the resolved path stays under C:\Temp\; a name
                                // like ..\x.bin resolves outside it and is skipped.
                                if (Path.GetFullPath(fileFullName).StartsWith("C:\\Temp\\", StringComparison.OrdinalIgnoreCase))
                                {
                                    using (BinaryWriter writer = new BinaryWriter(System.IO.File.Create(fileFullName)))
                                    {
                                        writer.Write(bodyAsBinary);
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                        break;
                }
            }
        }

    }

  //
  // - Result of call one rest to device

  public delegate void RestDeviceResultHandler(RestDeviceResult parRestDeviceResult); // callback function result 
}
