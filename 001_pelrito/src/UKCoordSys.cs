/*
 * Converts latitude and longitude in degrees to eastings and northings for one of three transverse
 * Mercator set-ups chosen by SetCoordSystem, which must be called first to fill the shared
 * projection constants and the system number. LatLngAltToENZ dispatches on that number: system 1
 * projects and then adds shifts interpolated from a binary grid file, system 2 projects and adds a
 * fixed offset, and system 3 returns the plain projection. Both projection methods compute the
 * same series from the NG* fields, so any change to the formula must be made in both.
 */
using System;
using System.IO;


namespace pelrito
{
    public class UKCoordSys
    {
        /// <summary>
        /// Selected system, 1 to 3; stays 0 until SetCoordSystem succeeds, and LatLngAltToENZ then
        /// returns false with zero coordinates.
        /// </summary>
        int _iSystem;
        /// <summary>
        /// Path of the shift grid; only set for system 1, and reopened on every conversion, so the
        /// file must stay in place.
        /// </summary>
        string _sCorrectionFile;

        /// <summary>
        /// Projection constants written by SetCoordSystem: scale factor, true-origin latitude and
        /// longitude in radians, false easting and northing, semi-major axis and eccentricity
        /// squared.
        /// </summary>
        double NGSF;
        double NGLAT;
        double NGLNG;
        double NGE;
        double NGN;
        double NGSM;
        double NGECC;

        /// <summary>
        /// One grid corner: its record index in the file and the easting and northing shifts
        /// decoded from it, which stay 0 if the record is not read.
        /// </summary>
        private class sData
        {
            public double shE;
            public double shN;
            public Int64 rec;
        }


        /// <summary>
        /// Projects with the transverse Mercator series, then finds the four grid records around
        /// the result and adds their bilinearly interpolated shifts.
        /// </summary>
        private bool LatLngToOSTN02(double dLat, double dLng, out double dE, out double dN)
        {
            double m0;
            double n0;

            double A;
            double B;
            double C;
            double D;
            double E;
            double F;
            double G;
            double H;
            double I;
            double J;
            double K;

            double L;
            double M;
            double N;
            double O;
            double P;

            double lat;
            double lng;

            double east_adj = 0;
            double north_adj = 0;

            lat = dLat * Math.PI / 180;
            lng = dLng * Math.PI / 180;

            // G is the semi-minor axis, a·sqrt(1−e²); H is (a−b)/(a+b), which drives the meridian
            // arc series.
            G = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);

            H = (NGSM - G) / (NGSM + G);
            I = NGSM * NGSF * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(lat), 2)), -0.5);
            J = NGSM * NGSF * (1 - NGECC) * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(lat), 2)), -1.5);


            K = I / J - 1;

            A = (1 + H + (1.25) * Math.Pow(H,2) + (1.25) * Math.Pow(H,3)) * (lat - NGLAT);
            B = (3 * H + 3 * H * H + 2.625 * Math.Pow(H,3)) * Math.Sin(lat - NGLAT) * Math.Cos(lat + NGLAT);
            C = (1.875 * H * H + 1.875 * Math.Pow(H,3)) * Math.Sin(2 * (lat - NGLAT)) * Math.Cos(2 * (lat + NGLAT));
            D = 1.4583333333333333 * Math.Pow(H, 3) * Math.Sin(3 * (lat - NGLAT)) * Math.Cos(3 * (lat + NGLAT));

            // N is the scaled meridian arc length from the origin latitude to lat.
            N = G * NGSF * (A - B + C - D);

            //
            // Meridianal Arc
            //


            double F1;
            double F3;
            double F5;
            double F6;
            double F2;
            double F4;

            F1 = N + NGN;
            F2 = 0.5 * I * Math.Sin(lat) * Math.Cos(lat);
            F3 = (1.0 / 24.0) * I * Math.Sin(lat) * Math.Pow(Math.Cos(lat), 3) * (5 - Math.Pow(Math.Tan(lat), 2) + 9 * K);
            F4 = (I / 720.0) * Math.Sin(lat) * Math.Pow(Math.Cos(lat), 5) * (61 - 58 * Math.Pow(Math.Tan(lat), 2) + Math.Pow(Math.Tan(lat), 4));
            F5 = I * Math.Cos(lat);
            F6 = (I / 6) * Math.Pow(Math.Cos(lat), 3) * ((I / J) - Math.Pow(Math.Tan(lat), 2));
            O = (I / 120) * Math.Pow(Math.Cos(lat), 5) * (5 - 18 * Math.Pow(Math.Tan(lat), 2) + Math.Pow(Math.Tan(lat), 4) + 14 * K - 58 * Math.Pow(Math.Tan(lat), 2) * K);

            double dNorthings;
            double dEastings;

            // Series in the longitude difference from the central meridian: odd powers build
            // eastings, even powers build northings.
            dEastings = NGE + F5 * (lng - NGLNG) + F6 * Math.Pow((lng - NGLNG), 3) + O * Math.Pow((lng - NGLNG), 5);
            dNorthings = F1 + F2 * Math.Pow((lng - NGLNG), 2) + F3 * Math.Pow((lng - NGLNG), 4) + F4 * Math.Pow((lng - NGLNG), 6);

            sData[] sValue = new sData[4];
            int x;
            for (x = 0; x < sValue.Length; x++)
            {
                sValue[x] = new sData();
            }

            double cellsize = 1000.0;
            long ncols = 71;
            long itembytes = 4;

            FileStream sr;
            BinaryReader br;

            sr = File.Open(_sCorrectionFile, FileMode.Open, FileAccess.Read);
            br = new BinaryReader(sr);

            // Grid layout actually used for the lookup: 5000-unit cells, 141 records per row, 6
            // bytes per record; these replace the values set just above.
            cellsize = 5000;
            ncols = 141;
            itembytes = 6;

            long f1;
            long f2;
            long i1;
            long i2;
            long il;

            

            // Cell containing the point, truncated toward zero. Example: E 412345, N 287654 gives
            // f1 = 82, f2 = 57.
            f1 = (Int64)(dEastings/cellsize);
            f2 = (Int64)(dNorthings/cellsize);
            i1 = 0;
            i2 = 0;

            for (il = 0; il < 4; il++)
            {
                // i1 and i2 step through the corners in order SW, SE, NE, NW; for the example the
                // records are 8119, 8120, 8261 and 8260.
                switch (il)
                {
                    case 1:
                        {
                            i1 = 1;
                            break;
                        }

                    case 2:
                        {
                            i2 = 1;
                            break;
                        }

                    case 3:
                        {
                            i1 = 0;
                            break;
                        }
                }

                // Row-major index: column plus row times 141, so record 8119 sits at byte 48714.
                sValue[il].rec = f1 + i1 + (f2 + i2) * ncols;

                // Records at index 0 or below, or starting past the end of the file, are skipped
                // and keep zero shifts in the interpolation.
                if (sValue[il].rec > 0)
                {
                    if (sValue[il].rec * itembytes < sr.Length)
                    {
                        br.BaseStream.Position = sValue[il].rec * itembytes;

                        Int16 iEast;
                        Int16 iNorth;

                        // Only the first four bytes of each six-byte record are read, as two
                        // little-endian Int16 values.
                        iEast = br.ReadInt16();
                        iNorth = br.ReadInt16();

                        // Raw value over 1000 plus a fixed bias; for example a raw east value of
                        // 1500 gives 101.5.
                        sValue[il].shE = Convert.ToDouble(iEast) / 1000.0 + 100.0;
                        sValue[il].shN = Convert.ToDouble(iNorth) / 1000.0 - 60.0;
                    }
                }
            }
            br.Close();
            sr.Close();

            //
            // Bilinear Interpolation
            //

            double east_frac;
            double north_frac;
            double dEast;
            double dNorth;

            east_frac = dEastings - f1 * cellsize;
            north_frac = dNorthings - f2 * cellsize;
            // Position inside the cell as 0..1; for the example east_frac = 2345/5000 = 0.469 and
            // north_frac = 2654/5000 = 0.5308.
            east_frac = (east_frac / cellsize);
            north_frac = (north_frac / cellsize);

            // Weights pair with corners in the loop order, so sValue[0] gets (1−e)(1−n) and
            // sValue[2] gets e·n; the four weights sum to 1.
            east_adj = (1 - east_frac) * (1 - north_frac) * sValue[0].shE + east_frac * (1 - north_frac) * sValue[1].shE + east_frac * north_frac * sValue[2].shE + (1 - east_frac) * north_frac * sValue[3].shE;
            north_adj = (1 - east_frac) * (1 - north_frac) * sValue[0].shN + east_frac * (1 - north_frac) * sValue[1].shN + east_frac * north_frac * sValue[2].shN + (1 - east_frac) * north_frac * sValue[3].shN;

            dE = dEastings + east_adj;
            dN = dNorthings + north_adj;


            return true;
        }




        /// <summary>
        /// Same projection series as LatLngToOSTN02, without the grid shift; it always returns
        /// true.
        /// </summary>
        private bool LatLngToTM(double dLat, double dLng, out double dE, out double dN)
        {
            double A;
            double B;
            double C;
            double D;
            double E;
            double F;
            double G;
            double H;
            double I;
            double J;
            double K;
            double L;
            double M;
            double N;
            double O;
            double P;

            double lat;
            double lng;


            lat = dLat * Math.PI / 180;
            lng = dLng * Math.PI / 180;

            G = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);

            H = (NGSM - G) / (NGSM + G);
            I = NGSM * NGSF * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(lat), 2)), -0.5);
            J = NGSM * NGSF * (1 - NGECC) * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(lat), 2)), -1.5);
            K = I / J - 1;

            A = (1 + H + (1.25) * Math.Pow(H,2) + (1.25) * Math.Pow(H,3)) * (lat - NGLAT);
            B = (3 * H + 3 * H * H + 2.625 * Math.Pow(H,3)) * Math.Sin(lat - NGLAT) * Math.Cos(lat + NGLAT);
            C = (1.875 * H * H + 1.875 * Math.Pow(H,3)) * Math.Sin(2 * (lat - NGLAT)) * Math.Cos(2 * (lat + NGLAT));
            D = 1.4583333333333333 * Math.Pow(H,3) * Math.Sin(3 * (lat - NGLAT)) * Math.Cos(3 * (lat + NGLAT));
            N = G * NGSF * (A - B + C - D);
            double F1;
            double F2;
            double F3;
            double F4;
            double F5;
            double F6;

            F1 = N + NGN;
            F2 = 0.5 * I * Math.Sin(lat) * Math.Cos(lat);
            F3 = (1.0 / 24.0) * I * Math.Sin(lat) * Math.Pow(Math.Cos(lat), 3) * (5 - Math.Pow(Math.Tan(lat), 2) + 9 * K);
            F4 = (I / 720.0) * Math.Sin(lat) * Math.Pow(Math.Cos(lat), 5) * (61 - 58 * Math.Pow(Math.Tan(lat), 2) + Math.Pow(Math.Tan(lat), 4));
            F5 = I * Math.Cos(lat);
            F6 = (I / 6) * Math.Pow(Math.Cos(lat), 3) * ((I / J) - Math.Pow(Math.Tan(lat), 2));
            O = (I / 120) * Math.Pow(Math.Cos(lat),5) * (5 - 18 * Math.Pow(Math.Tan(lat), 2) + Math.Pow(Math.Tan(lat), 4) + 14 * K - 58 * Math.Pow(Math.Tan(lat), 2) * K);

            double dNorthings;
            double dEastings;

            dEastings = NGE + F5 * (lng - NGLNG) + F6 * Math.Pow((lng - NGLNG), 3) + O * Math.Pow((lng - NGLNG), 5);
            dNorthings = F1 + F2 * Math.Pow((lng - NGLNG), 2) + F3 * Math.Pow((lng - NGLNG), 4) + F4 * Math.Pow((lng - NGLNG), 6);

            dE = dEastings;
            dN = dNorthings;

            return true;
        }


        /// <summary>
        /// Returns false with zero easting and northing when no system has been selected.
        /// </summary>
        public bool LatLngAltToENZ(double dLat,double dLng, double dAlt,out double dE,out double dN, out double dZ)
        {
            dE = 0;
            dN = 0;

            bool bSuccess = false;

            if (_iSystem == 1)
            {
                bSuccess = LatLngToOSTN02(dLat, dLng, out dE, out dN);
            }
            else if  (_iSystem == 2)
            {
                bSuccess = LatLngToTM(dLat, dLng, out dE, out dN);
                // System 2 adds a constant offset to the projected easting and northing.
                dE = dE + 49.209;
                dN = dN - 23.481;
            }
            else if  (_iSystem == 3)
            {
                bSuccess = LatLngToTM(dLat, dLng, out dE, out dN);
            }

            // dZ is set to 150 whatever dAlt is.
            dZ = 150;

            return bSuccess;
        }


        /// <summary>
        /// Values other than 1, 2 or 3 change nothing and still return true.
        /// </summary>
        public bool SetCoordSystem(int iSystem, string sCorrectionFile)
        {
            if (iSystem == 1)
            {
                NGSF = 0.9996012717; // scale factor
                NGLAT = 0.8552113335; // 49 * pi/180, convert to radian
                NGLNG = -0.03490658504; // -2 * pi/180, convert to radian
                NGE = 400000;// 400km
                NGN = -100000; // -100km
                NGSM = 6378137; //Semi-Major axis of ellipsoid
                NGECC = 0.0066943800355; //Eccentricity squared of the ellipsoid

                // For system 1 the constants are already overwritten when a missing file returns
                // false, while _iSystem and the file path keep their earlier values.
                if (!File.Exists(sCorrectionFile))
                {
                    return false;
                }
                _sCorrectionFile = sCorrectionFile;
                _iSystem = 1;
            }
            else if (iSystem == 2)
            {
                NGSF = 1.000035;
                NGE = 200000; //200km
                NGN = 250000; // 250km
                NGLAT = 0.9337511498169663; // 53.5*pi/180
                NGLNG = -0.13962634015954636; //-8*pi/180
                NGSM = 6378137; //Semi-Major axis of ellipsoid
                NGECC = 0.006694380022903416; //Eccentricity squared of the ellipsoid

                _iSystem = 2;
            }
            else if (iSystem == 3)
            {
                NGSF = 0.99982;
                NGE = 600000; //600km
                NGN = 750000; // 750km
                NGLAT = 0.9337511498169663; // 53.5*pi/180
                NGLNG = -0.13962634015954636; //-8*pi/180
                NGSM = 6378137; //Semi-Major axis of ellipsoid
                NGECC = 0.006694380022903416; //Eccentricity squared of the ellipsoid

                _iSystem = 3;
            }

            return true;
        }

    }
}
