/*
 * Each operation copies its request's fields into locals, calls a static helper in
 * UtilityLibrary.StreamGalore or BXMCSDBLayer.PI, and packs the result and the possibly changed
 * error message into a response. The Async variants run the synchronous method and wrap its result
 * in an already completed task.
 */
using System.Linq;
using System.Threading.Tasks;

namespace sv_cms
{
    // The svcms service (cms.svc of the admin site): hands content and files to the content
    // services that do not read the database themselves (isLocalDB=0).
    public class cms : Icms
    {
        public GetImageByteArrayWithResizeResponse GetImageByteArrayWithResize(GetImageByteArrayWithResizeRequest request)
        {
            // The size and error message go in by ref, so the response carries whatever the helper
            // wrote back, or the request's own values if it left them unchanged.
            int img_width = request.img_width, img_height = request.img_height;
            string err_msg = request.err_msg;
            // strm starts null and is passed by ref, but its returned value is not put in the
            // response.
            System.IO.Stream strm = null;
            byte[] buffer = UtilityLibrary.StreamGalore.GetImageByteArrayWithResize(request.file_path, request.width_max, request.height_max, request.isPadX, request.isPadY, request.img_ext, ref img_width, ref img_height, ref err_msg, request.web_color, request.isCrop, ref strm);
            return new GetImageByteArrayWithResizeResponse(buffer, img_width, img_height, err_msg);
        }

        public Task<GetImageByteArrayWithResizeResponse> GetImageByteArrayWithResizeAsync(GetImageByteArrayWithResizeRequest request)
        {
            // Task.FromResult only wraps a value, so the work has finished on the calling thread
            // before the task is returned.
            return Task.FromResult(GetImageByteArrayWithResize(request));
        }

        public GetByteArrayResponse GetByteArray(GetByteArrayRequest request)
        {
            string err_msg = request.err_msg;
            byte[] buffer = UtilityLibrary.StreamGalore.GetByteArray(request.file_path, ref err_msg);
            return new GetByteArrayResponse(buffer, err_msg);
        }

        public Task<GetByteArrayResponse> GetByteArrayAsync(GetByteArrayRequest request)
        {
            return Task.FromResult(GetByteArray(request));
        }

        public DeliverContentResponse DeliverContent(DeliverContentRequest request)
        {
            string err_msg = request.err_msg;
            var result = BXMCSDBLayer.PI.DeliverContent(request.box_id, request.isDeploy, ref err_msg);
            // A null result from the database layer stays null instead of becoming an empty array;
            // otherwise ToArray turns the result into the array the response expects.
            return new DeliverContentResponse(result == null ? null : result.ToArray(), err_msg);
        }

        public Task<DeliverContentResponse> DeliverContentAsync(DeliverContentRequest request)
        {
            return Task.FromResult(DeliverContent(request));
        }
    }
}
