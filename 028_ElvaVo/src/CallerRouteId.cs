namespace ElvaVo {
    /// <summary>
    /// Codes the log viewer routes its messages and log-record queries by.
    /// </summary>
    public class CallerRouteId {
        /// <summary>
        /// Numbers of the log viewer's messages, read through SPI_Msg.
        /// </summary>
        public enum MsgID {
            MID_log_msg_cleared_for_job = 1,
            MID_log_msg_all_cleared,
            MID_log_msg_Message,
            MID_log_bytes_copied,
            MID_LogDetail_ProgScheduled_task_started_3,
            MID_LogDetail_Unscheduled_task_started_5,
            MID_LogDetail_Scheduled_task_canceled_10,
            MID_LogDetail_Unscheduled_task_canceled_15,
            MID_LogDetail_Scheduled_task_stopped_20,
            MID_LogDetail_Unscheduled_task_stopped_25,
            MID_LogDetail_Abnormal_task_stop_35,
            MID_LogDetail_Region_name,
            MID_LogDetail_Folder_name,
            MID_LogDetail_Relation_name,
            MID_Logdetail_Procedure_name,
        }

        /// <summary>
        /// JobLogs.EventCategory of a record that reports no file event (the job start and stop
        /// records the log clean-up keeps).
        /// </summary>
        public enum CreateUpdateDeleteFetchStatus {
            NoEvent = MELRADEXEnums.SPIEventCategory.NoEvent,
        }
    }
}
