/*
 * Defines two WCF data contracts: an account record with its buying-power percentage and its list
 * of strategies, and a broker-update result that extends OmniVestResult with a user-action flag.
 * Each constructor and method wraps its body in a try/catch that passes any exception to
 * modOTError.LogError instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

using ZenveLor;

namespace OmniVest
{
   [DataContractAttribute]
   public class AccountInfo
   {
      [DataMemberAttribute]
      public int Id;
      [DataMemberAttribute]
      public string Name;
      [DataMemberAttribute]
      public double MaxBPPercent;
      [DataMemberAttribute]
      public List<StrategyInfo> Strategies;

      public AccountInfo(int id, string name, double maxBPPercent)
      { 
         try
         {
            this.Id = id;
            this.Name = name;
            this.MaxBPPercent = maxBPPercent;
            this.Strategies = new List<StrategyInfo>();
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }

      /// <summary>
      /// Scans the list in order and stops at the first strategy with a matching Id, so duplicate
      /// Ids do no harm. If Strategies is null, the foreach throws, the catch handles it and the
      /// method returns false. A false result can therefore mean absent or unreadable.
      /// </summary>
      public bool ContainsStrategy(int id)
      {
         try
         {
            foreach (StrategyInfo strategy in Strategies)
            {
               if (strategy.Id == id)
               {
                  return true;
               }
            }
            return false;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            return false;
         }
      }
   }

   [DataContractAttribute]
   public class UpdateBrokerInfoResult: OmniVestResult
   {
      [DataMemberAttribute]
      public bool RequireUserAction { get; set; }
      
      public UpdateBrokerInfoResult():base()
      {
         try
         {
            // The implicit base() call has already set Succeeded to false. This line makes a new
            // result need no user action until a caller says otherwise.
            this.RequireUserAction = false;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }
   }
}
