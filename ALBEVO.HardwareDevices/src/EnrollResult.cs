using System;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Defines the results of a enroll command, including the result status and biometric data
    /// </summary>
    public class EnrollResult : CommandResult
    {
        /// <summary>
        /// Both arrays are kept by reference as passed in or assigned, so later changes to a
        /// caller's array show through these properties.
        /// </summary>
        private byte[] m_biometricData1;
        private byte[] m_biometricData2;

        /// <summary>
        /// Create an instance of class EnrollResult that represents a successful command result
        /// </summary>
        /// <param name="deviceAddress">The address of the device that generated this result</param>
        /// <param name="biometricData1">The biometric data 1</param>
        /// <param name="biometricData2">The biometric data 2</param>
        public EnrollResult(DeviceAddress deviceAddress, byte[] biometricData1, byte[] biometricData2)
            : base(deviceAddress)
        {
            // Only this constructor fills the biometric data; a result built from an exception
            // leaves both arrays null until the setters are used.
            m_biometricData1 = biometricData1;
            m_biometricData2 = biometricData2;
        }

        /// <summary>
        /// Create an instance of class EnrollResult that represents a failed command result
        /// </summary>
        /// <param name="deviceAddress">The address of the device that generated this result</param>
        /// <param name="ex">The error that caused the command to fail</param>
        public EnrollResult(DeviceAddress deviceAddress, Exception ex)
            : base(deviceAddress, ex)
        {
        }

        /// <summary>
        /// Get or set the biometric data 1
        /// </summary>
        public byte[] BiometricData1
        {
            get { return m_biometricData1; }
            set { m_biometricData1 = value; }
        }

        /// <summary>
        /// Get or set the biometric data 2
        /// </summary>
        public byte[] BiometricData2
        {
            get { return m_biometricData2; }
            set { m_biometricData2 = value; }
        }
    }
}
