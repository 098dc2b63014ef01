/*
 * Converts between latitude/longitude/altitude and grid eastings/northings for several systems,
 * chosen by SetCoordSystem, which must be called first because it fills the projection fields that
 * every conversion reads. The public methods LatLngAltToENZ and ENZToLatLngAlt switch on _iSystem.
 * System 1 runs a Transverse Mercator series and then adds east/north shifts interpolated from
 * four nodes of a binary correction grid. Systems 2 and 3 run the same series with their own
 * constants, and system 2 also applies a fixed offset in both directions. System 4 only scales
 * degrees, and calcM supplies the meridional arc to both series directions.
 */
using System;
using System.IO;

namespace pelrito
{
    public class UKCoordSys
    {
        /// <summary>
        /// One node of the correction grid. Its shifts stay at their default 0.0 when the node's
        /// record is not read, so a skipped corner adds nothing to the interpolation.
        /// </summary>
        private class GridShift
        {
            public double shE;
            public double shN;
            public double shZ;
            /// <summary>
            /// Record index in the correction file; the byte offset is rec times the record size.
            /// </summary>
            public Int64 rec;
        }

        private double NGSF;		/* NATIONAL GRID SCALE FACTOR ON CENTRAL MERIDIAN */
        private double NGLAT;		/* LATITUDE OF TRUE ORIGIN */
        private double NGLNG;		/* LONGITUDE OF TRUE ORIGIN */
        private double NGE;		/* EASTINGS OF TRUE ORIGIN */
        private double NGN;		/* NORTHINGS OF TRUE ORIGIN */
        private double NGSM;		/* SEMI-MAJOR AXIS */
        private double NGECC;		/* ECCENTRICITY SQUARED */

        /// <summary>
        /// The public methods also accept 4; with the default 0, or any other value, they return
        /// false.
        /// </summary>
        private int _iSystem;	/* 1 - OSGB, 2 - IRISH, 3 - TM */
        /// <summary>
        /// Path of the binary grid read on every system-1 conversion; set only by SetCoordSystem
        /// for system 1 when the file exists.
        /// </summary>
        private string _sCorrectionFile;
        /// <summary>
        /// When true, the grid layout switches to 1000 m spacing with 701 records per row, and the
        /// height shift is applied.
        /// </summary>
        private bool _bOSTN15;	/* use OSTN15 file if exists */


        /**************************************************/
        /* convert a Lat, Lng, Alt to OSTN02 Transformation */
        private bool LatLngToOSTN02(double dLat, double dLng, double dAlt, out double dE, out double dN, out double dZ)
        {
            double latrd, longrd, semiMinor, n, nuf, rhof, etaf;
            double I, II, III, IIIA, IV, V, VI;
            double Es, INs;
            double shEGRID = 0.0;
            double shNGRID = 0.0;
            double hcoord = 0.0;
            double xcoord, ycoord, tx, ty;

            //convert degrees to radians
            latrd = dLat * Math.PI / 180;
            longrd = dLng * Math.PI / 180;

            // semi-minor axis and ellipsoid n
            semiMinor = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            n = (NGSM - semiMinor) / (NGSM + semiMinor);

            // compute the roc of the prime vertical and the meridian
            nuf = NGSM * NGSF * Math.Pow(1 - NGECC * Math.Pow(Math.Sin(latrd), 2), -0.5);
            rhof = NGSM * NGSF * (1 - NGECC) * Math.Pow(1 - NGECC * Math.Pow(Math.Sin(latrd), 2), -1.5);

            // This is eta squared, the ratio of the two radii minus one; it appears in the
            // higher-order terms.
            etaf = nuf / rhof - 1;

            // meridional arc plus northing of true origin
            I = calcM(n, latrd) + NGN;
            II = 0.5 * nuf * Math.Sin(latrd) * Math.Cos(latrd);
            III = nuf / 24 * Math.Sin(latrd) * Math.Pow(Math.Cos(latrd), 3) * (5 - Math.Pow(Math.Tan(latrd), 2) + 9 * etaf);
            IIIA = nuf / 720 * Math.Sin(latrd) * Math.Pow(Math.Cos(latrd), 5) * (61 - 58 * Math.Pow(Math.Tan(latrd), 2) + Math.Pow(Math.Tan(latrd), 4));
            IV = nuf * Math.Cos(latrd);
            V = nuf / 6 * Math.Pow(Math.Cos(latrd), 3) * (nuf / rhof - Math.Pow(Math.Tan(latrd), 2));
            VI = nuf / 120 * Math.Pow(Math.Cos(latrd), 5) * (5 - 18 * Math.Pow(Math.Tan(latrd), 2) + Math.Pow(Math.Tan(latrd), 4) + 14 * etaf - 58 * Math.Pow(Math.Tan(latrd), 2) * etaf);

            // Easting uses odd powers of the longitude difference from the true origin and
            // northing uses even powers; both differences are in radians.
            Es = NGE + IV * (longrd - NGLNG) + V * Math.Pow(longrd - NGLNG, 3) + VI * Math.Pow(longrd - NGLNG, 5);
            INs = I + II * Math.Pow(longrd - NGLNG, 2) + III * Math.Pow(longrd - NGLNG, 4) + IIIA * Math.Pow(longrd - NGLNG, 6);

            long r1, r2, row, col, modrec, recsize;
            int i;
            short iftrn, iftrn1, iftrn2;
            double hscale;
            // The four corners of the grid cell that contains the projected point.
            GridShift[] iout = new GridShift[4];
            for (i = 0; i < iout.Length; i++)
            {
                iout[i] = new GridShift();
            }

            // The file is opened on every call; File.Open throws if the path is missing.
            FileStream m_ostn_fs = File.Open(_sCorrectionFile, FileMode.Open, FileAccess.Read);
            BinaryReader m_ostn_br = new BinaryReader(m_ostn_fs);

            // Without OSTN15, nodes are 5000 m apart with 141 per row; OSTN15 uses 1000 m and 701.
            hscale = 5000;  // grid interval
            modrec = 141;   // records per grid row
            recsize = 6;    // bytes per record
            if (_bOSTN15)
            {
                hscale = 1000;  // at intervals of 1KM
                modrec = 701;
                recsize = 6;
            }

            // create record #'s for 4 nearest OSTN grid values
            row = (long)(Es / hscale);
            col = (long)(INs / hscale);

            r1 = 0;
            r2 = 0;
            // Corner order is (0,0), (+1 east), (+1,+1), (+1 north). The weights used in the
            // interpolation depend on this order.
            for (i = 0; i < 4; i++)
            {
                switch (i)
                {
                    case 0: r1 = 0; r2 = 0; break;
                    case 1: r1 = 1; r2 = 0; break;
                    case 2: r1 = 1; r2 = 1; break;
                    case 3: r1 = 0; r2 = 1; break;
                }
                iout[i].rec = row + r1 + (col + r2) * modrec;
                // if greater than actual records exist then use defaults
                if ((iout[i].rec > 0) && (iout[i].rec * recsize) < m_ostn_fs.Length)
                {
                    m_ostn_br.BaseStream.Position = (iout[i].rec * recsize);
                    // BinaryReader reads each value as a little-endian 16-bit integer: east, north
                    // and height in turn.
                    iftrn = m_ostn_br.ReadInt16();  // offset
                    iftrn1 = m_ostn_br.ReadInt16();
                    iftrn2 = m_ostn_br.ReadInt16();
                    // The raw value is in thousandths, and each component has its own fixed
                    // offset. Example: a raw east value of -1234 gives -1.234 + 100 = 98.766.
                    iout[i].shE = Convert.ToDouble(iftrn) / 1000 + 100;
                    iout[i].shN = Convert.ToDouble(iftrn1) / 1000 - 60;
                    iout[i].shZ = Convert.ToDouble(iftrn2) / 1000 + 50;
                }
            }

            m_ostn_br.Close();
            m_ostn_fs.Close();

            // Position of the point inside its cell. Dividing by the spacing gives fractions tx
            // and ty in [0, 1) for non-negative coordinates.
            xcoord = Es - row * hscale;
            ycoord = INs - col * hscale;

            tx = xcoord / hscale;
            ty = ycoord / hscale;

            // Bilinear weights sum to 1. With tx 0.345 and ty 0.789 they are 0.138205, 0.072795,
            // 0.272205 and 0.516795 for corners 0 to 3.
            shEGRID = (1 - tx) * (1 - ty) * iout[0].shE + tx * (1 - ty) * iout[1].shE + tx * ty * iout[2].shE + (1 - tx) * ty * iout[3].shE;
            shNGRID = (1 - tx) * (1 - ty) * iout[0].shN + tx * (1 - ty) * iout[1].shN + tx * ty * iout[2].shN + (1 - tx) * ty * iout[3].shN;
            hcoord = (1 - tx) * (1 - ty) * iout[0].shZ + tx * (1 - ty) * iout[1].shZ + tx * ty * iout[2].shZ + (1 - tx) * ty * iout[3].shZ;

            // The interpolated shifts are added to the projected coordinates.
            dE = Es + shEGRID;
            dN = INs + shNGRID;
            dZ = dAlt;
            // Without OSTN15, the altitude is returned unchanged.
            if (_bOSTN15)
            {
                dZ = dZ - hcoord;  // get original height
            }

            return true;
        }

		
		/**************************************************/
		/* convert a Lat, Lng to OSTN02 Transformation */
		private bool OSTN02ToLatLng(double dE, double dN, out double dLat, out double dLng)
		{
			double shEGRID, shNGRID, latrd;
			double semiMinor, n, nuf, rhof, etaf, M;
			double Es, INs, xcoord, ycoord, tx, ty, hscale, dtemp;
			double VII, VIII, IX, X, XI, XII, XIIA;
			double tolerance = 0.001;

			shEGRID = 0.0;
			shNGRID = 0.0;

			Es = dE;
			INs = dN;

            // Same four-corner lookup as the forward direction, but each record yields only its
            // east and north values.
            GridShift[] iout = new GridShift[4];

            for (int j = 0; j < iout.Length; j++)
            {
                iout[j] = new GridShift();
            }

            long r1, r2;
			int i;
			short iftrn, iftrn1;
			long row;
            long col, modrec, recsize;

            FileStream m_ostn_fs = File.Open(_sCorrectionFile, FileMode.Open, FileAccess.Read);
            BinaryReader m_ostn_br = new BinaryReader(m_ostn_fs);

			hscale = 5000;  // grid interval
            modrec = 141;   // records per grid row
            recsize = 6;    // bytes per record
            if (_bOSTN15)
            {
                hscale = 1000;  // at intervals of 1KM
                modrec = 701;
                recsize = 6;
            }

			// create record #'s for 4 nearest OSTN grid values
			row = (long)(Es / hscale);
			col = (long)(INs / hscale);


			r1 = 0;
			r2 = 0;
			for (i = 0; i < 4; i++)
			{
				switch (i)
				{
					case 0: r1 = 0; r2 = 0; break;
					case 1: r1 = 1; r2 = 0; break;
					case 2: r1 = 1; r2 = 1; break;
					case 3: r1 = 0; r2 = 1; break;
				}
                iout[i].rec = row + r1 + (col + r2) * modrec;

                // if greater than actual records exist then use defaults
                if ((iout[i].rec > 0) && (iout[i].rec * recsize) < m_ostn_fs.Length)
				{
					m_ostn_br.BaseStream.Position = (iout[i].rec * recsize);
					iftrn = m_ostn_br.ReadInt16();  // offset
					iftrn1 = m_ostn_br.ReadInt16();
					iout[i].shE = Convert.ToDouble(iftrn) / 1000 + 100;
					iout[i].shN = Convert.ToDouble(iftrn1) / 1000 - 60;

                    // This is evaluated after each successful read. Unread corners hold zero, so
                    // the value left after the last readable corner equals the full interpolation;
                    // if no corner is readable, both shifts stay zero.
                    xcoord = Es - row * hscale;
                    ycoord = INs - col * hscale;

                    tx = xcoord / hscale;
                    ty = ycoord / hscale;

                    shEGRID = (1 - tx) * (1 - ty) * iout[0].shE + tx * (1 - ty) * iout[1].shE + tx * ty * iout[2].shE + (1 - tx) * ty * iout[3].shE;
                    shNGRID = (1 - tx) * (1 - ty) * iout[0].shN + tx * (1 - ty) * iout[1].shN + tx * ty * iout[2].shN + (1 - tx) * ty * iout[3].shN;
				}
			}

			m_ostn_br.Close();
			m_ostn_fs.Close();

			// The shifts are removed once, without iterating on the unshifted position.
			Es = Es - shEGRID;
			INs = INs - shNGRID;

			// semi-minor axis and ellipsoid n
			semiMinor = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
			n = (NGSM - semiMinor) / (NGSM + semiMinor);

            // iterate for lat until the meridional arc matches the northing
            latrd = (INs - NGN) / (NGSM * NGSF) + NGLAT;
            M = calcM(n, latrd);

            // The loop continues while the gap either way is at least tolerance: south of the true
            // origin the first estimate overshoots and the gap is negative.
            while (Math.Abs(INs - NGN - M) >= tolerance)
            {
                // Each step adds the remaining northing gap, converted to radians at radius a·F0.
                // The loop stops when calcM is within 0.001 of the target, in the units of the
                // semi-major axis.
                latrd = (INs - NGN - M) / (NGSM * NGSF) + latrd;
                M = calcM(n, latrd);
            }

			// compute the roc of the prime vertical and the meridian
            nuf = NGSM * NGSF * Math.Pow(1 - NGECC * Math.Pow(Math.Sin(latrd), 2), -0.5);
            rhof = NGSM * NGSF * (1 - NGECC) * Math.Pow(1 - NGECC * Math.Pow(Math.Sin(latrd), 2), -1.5);

            etaf = nuf / rhof - 1;

            // Inverse series coefficients, evaluated at the latitude whose meridional arc matches
            // the northing.
            VII = Math.Tan(latrd) / (2 * rhof * nuf);
            VIII = Math.Tan(latrd) / (24 * rhof * Math.Pow(nuf, 3)) * (5 + 3 * Math.Pow(Math.Tan(latrd), 2) + etaf - 9 * Math.Pow(Math.Tan(latrd), 2) * etaf);
            IX = Math.Tan(latrd) / (720 * rhof * Math.Pow(nuf, 5)) * (61 + 90 * Math.Pow(Math.Tan(latrd), 2) + 45 * Math.Pow(Math.Tan(latrd), 4));
            X = 1 / Math.Cos(latrd) / nuf;
            XI = 1 / Math.Cos(latrd) / (6 * Math.Pow(nuf, 3)) * (nuf / rhof + 2 * Math.Pow(Math.Tan(latrd), 2));
            XII = 1 / Math.Cos(latrd) / (120 * Math.Pow(nuf, 5)) * (5 + 28 * Math.Pow(Math.Tan(latrd), 2) + 24 * Math.Pow(Math.Tan(latrd), 4));
            XIIA = 1 / Math.Cos(latrd) / (5040 * Math.Pow(nuf, 7)) * (61 + 662 * Math.Pow(Math.Tan(latrd), 2) + 1320 * Math.Pow(Math.Tan(latrd), 4) + 720 * Math.Pow(Math.Tan(latrd), 6));

            // The easting offset from the false easting drives both series: even powers correct
            // latitude and odd powers give longitude.
            dtemp = Es - NGE;
            dLat = latrd - VII * Math.Pow(dtemp, 2) + VIII * Math.Pow(dtemp, 4) - IX * Math.Pow(dtemp, 6);
            dLng = NGLNG + X * dtemp - XI * Math.Pow(dtemp, 3) + XII * Math.Pow(dtemp, 5) - XIIA * Math.Pow(dtemp, 7);

			// Series results are in radians and are returned in degrees.
			dLat = dLat * 180 / Math.PI;
			dLng = dLng * 180 / Math.PI;

			return true;
		}

        /// <summary>
        /// The same forward series as LatLngToOSTN02, without any grid shift or height change.
        /// </summary>
        private bool LatLngToTM(double dLat, double dLng, out double dE, out double dN)
        {
            double latrd, longrd, semiMinor, n, nuf, rhof, etaf;
            double I, II, III, IIIA, IV, V, VI;

            //convert degrees to radians
            latrd = dLat * Math.PI / 180;
            longrd = dLng * Math.PI / 180;

            // semi-minor axis and ellipsoid n
            semiMinor = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            n = (NGSM - semiMinor) / (NGSM + semiMinor);

            // compute the roc of the prime vertical and the meridian
            nuf = NGSM * NGSF * Math.Pow(1 - NGECC * Math.Pow(Math.Sin(latrd), 2), -0.5);
            rhof = NGSM * NGSF * (1 - NGECC) * Math.Pow(1 - NGECC * Math.Pow(Math.Sin(latrd), 2), -1.5);

            etaf = nuf / rhof - 1;

            // meridional arc plus northing of true origin
            I = calcM(n, latrd) + NGN;
            II = 0.5 * nuf * Math.Sin(latrd) * Math.Cos(latrd);
            III = nuf / 24 * Math.Sin(latrd) * Math.Pow(Math.Cos(latrd), 3) * (5 - Math.Pow(Math.Tan(latrd), 2) + 9 * etaf);
            IIIA = nuf / 720 * Math.Sin(latrd) * Math.Pow(Math.Cos(latrd), 5) * (61 - 58 * Math.Pow(Math.Tan(latrd), 2) + Math.Pow(Math.Tan(latrd), 4));
            IV = nuf * Math.Cos(latrd);
            V = nuf / 6 * Math.Pow(Math.Cos(latrd), 3) * (nuf / rhof - Math.Pow(Math.Tan(latrd), 2));
            VI = nuf / 120 * Math.Pow(Math.Cos(latrd), 5) * (5 - 18 * Math.Pow(Math.Tan(latrd), 2) + Math.Pow(Math.Tan(latrd), 4) + 14 * etaf - 58 * Math.Pow(Math.Tan(latrd), 2) * etaf);

            //return the x and y
            dE = NGE + IV * (longrd - NGLNG) + V * Math.Pow(longrd - NGLNG, 3) + VI * Math.Pow(longrd - NGLNG, 5);
            dN = I + II * Math.Pow(longrd - NGLNG, 2) + III * Math.Pow(longrd - NGLNG, 4) + IIIA * Math.Pow(longrd - NGLNG, 6);

            return true;
        }

        private bool TMToLatLng(double dE, double dN, out double dLat, out double dLng)
        {
            double shEGRID, shNGRID;
            double latrd, semiMinor, n, nuf, rhof, etaf, M;
            double VII, VIII, IX, X, XI, XII, XIIA;
            double tolerance = 0.001;
            double dtemp = 0.0;

            // No grid applies here, so the projection inverts the inputs directly.
            shEGRID = 0;
            shNGRID = 0;
            double Es = dE - shEGRID;
            double INs = dN - shNGRID;

            // semi-minor axis and ellipsoid n
            semiMinor = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            n = (NGSM - semiMinor) / (NGSM + semiMinor);

            // iterate for lat until the meridional arc matches the northing
            latrd = (INs - NGN) / (NGSM * NGSF) + NGLAT;
            M = calcM(n, latrd);

            // Same iteration as OSTN02ToLatLng, with the same 0.001 stopping gap.
            while (Math.Abs(INs - NGN - M) >= tolerance)
            {
                latrd = (INs - NGN - M) / (NGSM * NGSF) + latrd;
                M = calcM(n, latrd);
            }

            // compute the roc of the prime vertical and the meridian
            nuf = NGSM * NGSF * Math.Pow(1 - NGECC * Math.Pow(Math.Sin(latrd), 2), -0.5);
            rhof = NGSM * NGSF * (1 - NGECC) * Math.Pow(1 - NGECC * Math.Pow(Math.Sin(latrd), 2), -1.5);

            etaf = nuf / rhof - 1;

            VII = Math.Tan(latrd) / (2 * rhof * nuf);
            VIII = Math.Tan(latrd) / (24 * rhof * Math.Pow(nuf, 3)) * (5 + 3 * Math.Pow(Math.Tan(latrd), 2) + etaf - 9 * Math.Pow(Math.Tan(latrd), 2) * etaf);
            IX = Math.Tan(latrd) / (720 * rhof * Math.Pow(nuf, 5)) * (61 + 90 * Math.Pow(Math.Tan(latrd), 2) + 45 * Math.Pow(Math.Tan(latrd), 4));
            X = 1 / Math.Cos(latrd) / nuf;
            XI = 1 / Math.Cos(latrd) / (6 * Math.Pow(nuf, 3)) * (nuf / rhof + 2 * Math.Pow(Math.Tan(latrd), 2));
            XII = 1 / Math.Cos(latrd) / (120 * Math.Pow(nuf, 5)) * (5 + 28 * Math.Pow(Math.Tan(latrd), 2) + 24 * Math.Pow(Math.Tan(latrd), 4));
            XIIA = 1 / Math.Cos(latrd) / (5040 * Math.Pow(nuf, 7)) * (61 + 662 * Math.Pow(Math.Tan(latrd), 2) + 1320 * Math.Pow(Math.Tan(latrd), 4) + 720 * Math.Pow(Math.Tan(latrd), 6));

            // Same inverse series as OSTN02ToLatLng, applied to the unshifted coordinates.
            dtemp = Es - NGE;
            dLat = latrd - VII * Math.Pow(dtemp, 2) + VIII * Math.Pow(dtemp, 4) - IX * Math.Pow(dtemp, 6);
            dLng = NGLNG + X * dtemp - XI * Math.Pow(dtemp, 3) + XII * Math.Pow(dtemp, 5) - XIIA * Math.Pow(dtemp, 7);

            dLat = dLat * 180 / Math.PI;
            dLng = dLng * 180 / Math.PI;
            return true;
        }

        ///////////////////////////////////////////////////////

		/**************************************************/
		/* convert a Lat, Lng to E, N, Alt */
        public bool LatLngAltToENZ(double dLat, double dLng, double dAlt, out double dE, out double dN, out double dZ)
		{
            // Outputs are preset so an unknown system returns zeros, false and the input altitude.
            dE = 0;
            dN = 0;
			Boolean bOk = false;

            // Only system 1 can change the altitude; every other branch leaves it as given.
            dZ = dAlt;
			if (_iSystem == 1)
			{
				bOk = LatLngToOSTN02(dLat, dLng, dAlt, out dE, out dN, out dZ);
			}
            else if (_iSystem == 2)
            {
                bOk = LatLngToTM(dLat, dLng, out dE, out dN);
                // reduce dN and dE due to scaling error prior to adding Irish corrections
                dE = dE + 49.209;        // shift back to add the required inverse nudge
                // ENZToLatLngAlt applies exactly opposite offsets before inverting, so a round
                // trip cancels them.
                dN = dN - 23.481;
            }
            else if (_iSystem == 3)
            {
                bOk = LatLngToTM(dLat, dLng, out dE, out dN);
            }
            else if (_iSystem == 4)
            {
                // Mode 4 scales degrees by 100000, so 1 degree becomes 100000 units.
                dE = dLng * 100000;
                dN = dLat * 100000;
                bOk = true;
            }
			// This is false when _iSystem is not 1 to 4, for example if SetCoordSystem was never
			// called.
			return bOk;
		}

		/**************************************************/
		/* meridional arc for the given latitude */
		private double calcM(double n, double latr)
		{
			// Meridional arc from the true-origin latitude to latr, as a series in n up to n
			// cubed, scaled by b·F0. At latr equal to NGLAT every term is zero, so the arc is 0.
			double semiMinor, atot, btot, ctot, dtot;

			// b is recomputed from the fields here, while n comes from the caller.
			semiMinor = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);

			atot = (1 + n + 1.25 * Math.Pow(n, 2) + 1.25 * Math.Pow(n, 3)) * (latr - NGLAT);
			btot = (3 * n + 3 * n * n + 2.625 * Math.Pow(n, 3)) * Math.Sin(latr - NGLAT) * Math.Cos(latr + NGLAT);
			ctot = (1.875 * n * n + 1.875 * Math.Pow(n, 3)) * Math.Sin(2 * (latr - NGLAT)) * Math.Cos(2 * (latr + NGLAT));
			dtot = 35.0 / 24.0 * Math.Pow(n, 3) * Math.Sin(3 * (latr - NGLAT)) * Math.Cos(3 * (latr + NGLAT));

			return semiMinor * NGSF * (atot - btot + ctot - dtot);
		}

		// OSTN02-corrections backwards from E N Alt
        public bool ENZToLatLngAlt(double dE, double dN, double dZ, out double dLat, out double dLng, out double dAlt)
		{
			// The altitude passes through unchanged for every system.
			dLat = 0;
			dLng = 0;
			Boolean bOk = false;

			if (_iSystem == 1)
			{
				bOk = OSTN02ToLatLng(dE, dN, out dLat, out dLng);
			}
            else if (_iSystem == 2)
            {
                // reduce dN and dE due to scaling error prior to adding Irish corrections
                dE = dE - 49.209;        // shift back to add the required inverse nudge
                // These undo the offsets added by LatLngAltToENZ for system 2.
                dN = dN + 23.481;
                bOk = TMToLatLng(dE, dN, out dLat, out dLng);
            }
            else if (_iSystem == 3)
            {
                bOk = TMToLatLng(dE, dN, out dLat, out dLng);
            }
            else if (_iSystem == 4)
            {
                // Mode 4 divides by the same 100000 used in the forward direction.
                dLng = dE / 100000;
                dLat = dN / 100000;
                bOk = true;
            }
            dAlt = dZ;

			return bOk;
		}

		/**************************************************/
        public bool SetCoordSystem(int iSystem, string sCorrectionFile)
		{
			// System 1 stores its constants before checking the files, so they stay changed even
			// when it returns false.
			if (iSystem == 1)
			{
				NGSF = 0.9996012717;
				NGLAT = 0.8552113335;
				NGLNG = -0.03490658504;
				NGE = 400000.0;
				NGN = -100000.0;
				NGSM = 6378137;
				NGECC = 0.0066943800355;

                // check if OSTN15 file exists and use it in preference
                string sFile = sCorrectionFile.Replace("02", "15");
                // If the OSTN15 file exists it takes precedence over the given file.
                if (System.IO.File.Exists(sFile))
                {
                    _sCorrectionFile = sFile;
                    _bOSTN15 = true;
                    _iSystem = 1;
                    return true;
                }
                else if (System.IO.File.Exists(sCorrectionFile))
                {
                    _sCorrectionFile = sCorrectionFile;
                    _iSystem = 1;
                    return true;
                }
                else
                {
                    // If neither file exists, _iSystem and _sCorrectionFile keep their earlier
                    // values.
                    return false;
                }
			}
			else if (iSystem == 2)
			{
				// Systems 2 and 3 share the origin latitude, longitude and ellipsoid, and differ
				// only in scale factor and false origin. The correction file is ignored for both.
				NGSF = 1.000035;
				NGE = 200000.0;
				NGN = 250000.0;
				NGLAT = 0.9337511498169663;
				NGLNG = -0.13962634015954636;
				NGSM = 6378137;
				NGECC = 0.006694380022903416;
				_iSystem = 2;
			}
			else if (iSystem == 3)
			{
				NGSF = 0.99982;
				NGE = 600000.0;
				NGN = 750000.0;
				NGLAT = 0.9337511498169663;
				NGLNG = -0.13962634015954636;
				NGSM = 6378137;
				NGECC = 0.006694380022903416;
				_iSystem = 3;
			}
			else if (iSystem == 4)
			{
				// Mode 4 leaves the projection fields as they were, because its conversions do not
				// use them.
				_iSystem = 4;
			}

			// Every iSystem other than 1 returns true, including unknown values that change
			// nothing.
			return true;
		}
	}
}
