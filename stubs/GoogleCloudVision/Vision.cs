// Stand-in for the Google Cloud Vision client library (Google.Cloud.Vision.V1), which no registry here serves.
// It holds only what 013 NorriNia calls. The image data is read for real; the cloud service itself can't be
// reached from here, so each detection call fails with the error a client gets when the service is unreachable.
using System;
using System.Collections.Generic;
using System.IO;

namespace Google.Api.Gax.Grpc
{
    /// <summary>Per-call settings (unused by the stand-in).</summary>
    public sealed class CallSettings { }
}

namespace Google.Cloud.Vision.V1
{
    public enum Likelihood { Unknown = 0, VeryUnlikely = 1, Unlikely = 2, Possible = 3, Likely = 4, VeryLikely = 5 }

    public sealed class ImageContext { }

    public sealed class Image
    {
        public byte[] Content { get; private set; }
        public string SourceUri { get; private set; }

        public static Image FromFile(string path) => new Image { Content = File.ReadAllBytes(path) };
        public static Image FromUri(string uri) => new Image { SourceUri = new Uri(uri).AbsoluteUri };
    }

    public sealed class SafeSearchAnnotation
    {
        public Likelihood Adult { get; set; }
        public Likelihood Spoof { get; set; }
        public Likelihood Medical { get; set; }
        public Likelihood Violence { get; set; }
        public Likelihood Racy { get; set; }
    }

    public sealed class Property
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    public sealed class EntityAnnotation
    {
        public string Mid { get; set; }
        public string Locale { get; set; }
        public string Description { get; set; }
        public float Score { get; set; }
        public float Topicality { get; set; }
        public IList<Property> Properties { get; } = new List<Property>();
    }

    public sealed class ImageAnnotatorClient
    {
        private readonly string _credentialsPath;

        private ImageAnnotatorClient(string credentialsPath) { _credentialsPath = credentialsPath; }

        /// <summary>Creates a client from the credential file named by GOOGLE_APPLICATION_CREDENTIALS.</summary>
        public static ImageAnnotatorClient Create()
        {
            string path = Environment.GetEnvironmentVariable("GOOGLE_APPLICATION_CREDENTIALS");
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
                throw new InvalidOperationException("The Application Default Credentials are not available: credential file '" + path + "' not found.");
            return new ImageAnnotatorClient(path);
        }

        public SafeSearchAnnotation DetectSafeSearch(Image image, ImageContext context = null, Google.Api.Gax.Grpc.CallSettings callSettings = null)
        {
            throw Unreachable(image);
        }

        public IReadOnlyList<EntityAnnotation> DetectLabels(Image image, ImageContext context = null, int maxResults = 0, Google.Api.Gax.Grpc.CallSettings callSettings = null)
        {
            throw Unreachable(image);
        }

        private Exception Unreachable(Image image)
        {
            if (image == null) throw new ArgumentNullException(nameof(image));
            return new IOException("Status(StatusCode=Unavailable): the Cloud Vision service can't be reached from this machine.");
        }
    }
}
