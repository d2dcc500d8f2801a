/*
 * Moves a gate target point by a random offset. The direction comes from a normalized random
 * vector and the length is drawn between 50,000 and 80,000.
 */
using NLog;
using Nexus.Utilities;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.World;
using System;
using System.Collections.Generic;
using VRageMath;

namespace Nexus.Scripts.NexusGateScripts
{
    public class GateFilterRando
    {

        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        private static readonly Random Rand = new Random();

        /// <summary>
        /// Always returns true; if anything throws, it is logged and Target may be left unchanged.
        /// </summary>
        public bool GateInput(List<MyCubeGrid> Grids, List<long> AllPlayers, ref Vector3D Target, ref string ChatResponse)
        {
            try
            {
                Vector3D vR = RandomDirection();
                double sRange = RandomNumberBetween(50000, 80000);
                // A direction of (0, 1, 0) and a range of 60,000 give an offset of (0, 60000, 0).
                Vector3D Result = vR * sRange;

                Transform(ref Target, Result);

                Log.Warn($"Calculated Transform: {Target}");


                Log.Warn($"Calculated Pos: {Target}");

            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            return true;
        }


        public void Transform(ref Vector3D Original, Vector3D Transform)
        {
            Original.X += Transform.X;
            Original.Y += Transform.Y;
            Original.Z += Transform.Z;
        }


        private Vector3D RandomDirection()
        {
            Vector3D vec = new Vector3D(0,0,0);
            vec.X = RandomNumberBetween(-0.999999, 0.999999);
            vec.Y = RandomNumberBetween(-0.999999, 0.999999);
            vec.Z = RandomNumberBetween(-0.999999, 0.999999);

            // Normalizing to unit length keeps only the direction, so sRange alone sets the
            // distance.
            vec = Vector3D.Normalize(vec);

            return vec;
        }
        private double RandomNumberBetween(double minValue, double maxValue)
        {
            double next;
            // Rand is static and shared by all instances, and System.Random is not thread-safe, so
            // each draw is locked.
            lock (Rand)
                next = Rand.NextDouble();

            return minValue + (next * (maxValue - minValue));
        }

    }
}
